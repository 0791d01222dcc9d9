Imports System.IO
Imports Xunit

''' <summary>
''' Each test writes input files into its own temp folder, runs Converter or TextExtractor on them
''' and compares the exact output, so the expected strings fix the HTML wrapper, the hit marks, the
''' truncation notice and the error text.
''' </summary>
Public Class ConverterTests
    ''' <summary>
    ''' This notice is added after output is cut at MaxSize, and it closes the body and html
    ''' elements that the cut left open.
    ''' </summary>
    Private Const Notice As String = "<br><br>Please note: the output was truncated due to the size of the document. To see the full content of the document you must open the actual document.</body></html>"
    ''' <summary>
    ''' This is a minimal RTF with one bold run. The HTML tests match the bold markup with a loose
    ''' pattern because RtfPipe chooses the tags, while the plain-text test expects only the words.
    ''' </summary>
    Private Const RtfText As String = "{\rtf1\ansi{\fonttbl\f0\fswiss Arial;}\f0 Rich {\b bold} words\par}"
    ''' <summary>
    ''' A new GUID per instance keeps each test's files apart, because xUnit builds a fresh instance
    ''' for every test.
    ''' </summary>
    Private ReadOnly msFolder As String = Path.Combine(Path.GetTempPath(), "khconv" & Guid.NewGuid().ToString("N"))

    ''' <summary>
    ''' It creates the folder on demand, so it can be the first call in any test, and it overwrites
    ''' a file with the same name.
    ''' </summary>
    Private Function WriteFile(sName As String, sText As String) As String
        Directory.CreateDirectory(msFolder)
        Dim sFile As String = Path.Combine(msFolder, sName)
        File.WriteAllText(sFile, sText)
        Return sFile
    End Function

    ''' <summary>
    ''' Hits are wrapped in &lt;b&gt; and &lt;/b&gt;, which the expected strings depend on. MaxSize
    ''' 0 is passed when no cut is wanted, and no notice is expected then.
    ''' </summary>
    Private Shared Function NewConverter(sFile As String, nFormat As Integer, sHits As String, nMaxSize As Integer) As Converter
        Dim oConverter As New Converter()
        oConverter.InputFile = sFile
        oConverter.OutputFormat = nFormat
        oConverter.OutputToString = True
        oConverter.Hits = sHits
        oConverter.BeforeHit = "<b>"
        oConverter.AfterHit = "</b>"
        oConverter.MaxSize = nMaxSize
        Return oConverter
    End Function

    ''' <summary>
    ''' Output goes to a string, and the Using block disposes the converter only after OutputString
    ''' has been read.
    ''' </summary>
    Private Shared Function Convert(sFile As String, nFormat As Integer, Optional sHits As String = "", Optional nMaxSize As Integer = 0) As String
        Using oConverter As Converter = NewConverter(sFile, nFormat, sHits, nMaxSize)
            oConverter.Execute()
            Return oConverter.OutputString
        End Using
    End Function

    ''' <summary>
    ''' It returns the extractor after Execute so callers can read OutputString and ErrorCount.
    ''' MsgTests uses it as well.
    ''' </summary>
    Friend Shared Function Extract(sFile As String) As TextExtractor
        Dim oExtractor As New TextExtractor()
        oExtractor.InputFile = sFile
        oExtractor.Execute()
        Return oExtractor
    End Function

    <Fact>
    Public Sub TextFileBecomesHtmlOrPlainTextWithItsHitsMarked()
        Dim sFile As String = WriteFile("a.txt", "One quick fox & a dog" & vbCrLf & "jumps quick.")
        ' Hits are word offsets counted from zero, and & is neither a letter nor a digit, so the
        ' words are One 0, quick 1, fox 2, a 3, dog 4, jumps 5, quick 6. "2 6" therefore marks fox
        ' and the second quick. In HTML the & is escaped and the line break becomes <br>, while
        ' plain text keeps both as they were.
        Assert.Equal("<html><body>One quick <b>fox</b> &amp; a dog<br>jumps <b>quick</b>.</body></html>", Convert(sFile, 226, "2 6"))
        Assert.Equal("One quick <b>fox</b> & a dog" & vbCrLf & "jumps <b>quick</b>.", Convert(sFile, 0, "2 6"))
    End Sub

    <Fact>
    Public Sub RtfFileBecomesHtml()
        Dim sHtml As String = Convert(WriteFile("a.rtf", RtfText), 226)
        Assert.StartsWith("<html><body>", sHtml)
        Assert.EndsWith("</body></html>", sHtml)
        Assert.Matches("Rich <[^>]+>bold</[^>]+> words", sHtml)
    End Sub

    <Fact>
    Public Sub HitsOfASearchMarkTheFoundWordsOfTheConvertedDocument()
        ' The fox inside the style block is skipped when words are counted, so it is neither
        ' indexed nor marked. café counts as one word because its entity decodes to one letter,
        ' and &nbsp; splits fox from cub.
        Dim sFile As String = WriteFile("page.html", "<html><head><style>p {color: fox}</style></head><body><p>A caf&eacute; <i>fox</i><br>met a fox&nbsp;cub.</p></body></html>")
        Dim sIndex As String = Path.Combine(msFolder, "index")
        Assert.True(New cServer(sIndex).CheckIndex(sIndex))
        Assert.True(IndexTests.Store(sIndex, IndexTests.Element(sFile, Nothing, "Fox Smith")))
        ' Words are counted through the text first and then through the field values: A 0, café 1,
        ' fox 2, met 3, a 4, fox 5, cub 6, Fox 7, Smith 8.
        Dim sHits As String = CStr(IndexTests.Search(sIndex, "fox caf*").Element("Item").Element("Hits"))
        ' HTML input is not unwrapped, so the whole original page sits inside a new html and body
        ' pair. The marks go around the words and leave the entity and the i tags as they are.
        Assert.Equal("<html><body><html><head><style>p {color: fox}</style></head><body><p>A <b>caf&eacute;</b> <i><b>fox</b></i><br>met a <b>fox</b>&nbsp;cub.</p></body></html></body></html>", Convert(sFile, 226, sHits))
        Using oConverter As Converter = NewConverter(sFile, 0, sHits, 0)
            ' With InputFields set, the field values follow the text in plain output, so the Fox
            ' of the Author value is marked too. The style text is dropped, and &nbsp; becomes a
            ' space.
            oConverter.InputFields = "Author" & vbTab & "Fox Smith"
            oConverter.Execute()
            Assert.Equal("A <b>café</b> <b>fox</b>" & vbCrLf & "met a <b>fox</b> cub." & vbCrLf & "<b>Fox</b> Smith", oConverter.OutputString)
        End Using
    End Sub

    <Fact>
    Public Sub OutputAboveMaxSizeIsCutAndRepairedInAStringAndInAFile()
        Dim sFile As String = WriteFile("long.txt", String.Join(" ", Enumerable.Repeat("word", 100)))
        ' The input is 100 four-letter words and MaxSize is 60. The 12 characters of <html><body>
        ' count toward it, which leaves 44 for nine words and eight spaces and then 4 for " wor".
        ' The cut can therefore fall inside a word before the notice is added.
        Dim sExpected As String = "<html><body>" & String.Join(" ", Enumerable.Repeat("word", 9)) & " wor" & Notice
        Assert.Equal(sExpected, Convert(sFile, 226, "", 60))
        Using oConverter As Converter = NewConverter(sFile, 226, "", 60)
            ' The same cut must hold when the output goes to a file instead of a string.
            oConverter.OutputToString = False
            oConverter.OutputFile = Path.Combine(msFolder, "out.html")
            oConverter.Execute()
            Assert.Equal(sExpected, File.ReadAllText(oConverter.OutputFile))
        End Using
    End Sub

    <Fact>
    Public Sub TruncatedHtmlLosesAHalfWrittenTagAndATableLeftOpen()
        ' A cut inside the second table drops that whole table, since it was left open, and keeps
        ' the closed paragraph before it. The 12 is the length of <html><body>.
        Dim sTables As String = "<p>intro</p><table><tr><td>one</td></tr></table><p>mid</p><table><tr><td>two</td></tr></table>"
        Assert.Equal("<html><body><p>intro</p><table><tr><td>one</td></tr></table><p>mid</p>" & Notice,
                     Convert(WriteFile("tables.htm", sTables), 226, "", 12 + sTables.IndexOf("two")))
        ' The cut comes three letters into outer, which is inside the outer table after its inner
        ' table has closed. The whole outer table is dropped, not only its inner part.
        Dim sNested As String = "<p>intro</p><table><tr><td>one</td></tr></table><table><tr><td><table><tr><td>in</td></tr></table>outer</td></tr></table>"
        Assert.Equal("<html><body><p>intro</p><table><tr><td>one</td></tr></table>" & Notice,
                     Convert(WriteFile("nested.htm", sNested), 226, "", 12 + sNested.IndexOf("outer") + 3))
        ' The cut falls inside the opening tag <p class, so the half-written tag is removed along
        ' with its content.
        Dim sTag As String = "<p>intro</p><p class=""x"">end</p>"
        Assert.Equal("<html><body><p>intro</p>" & Notice, Convert(WriteFile("tag.htm", sTag), 226, "", 12 + sTag.IndexOf("class")))
    End Sub

    <Fact>
    Public Sub MissingInputFileGivesErrorsAndNoOutput()
        ' No exception reaches the caller. Execute records an error whose text is a number, then "
        ' - ", then the file name, and the output stays empty.
        Using oConverter As Converter = NewConverter(Path.Combine(msFolder, "missing.txt"), 226, "", 0)
            oConverter.Execute()
            Assert.True(oConverter.ErrorCount > 0)
            Assert.Matches("^\d+ - .*missing\.txt", oConverter.Errors)
            Assert.Equal("", oConverter.OutputString)
        End Using
    End Sub

    <Fact>
    Public Sub HitsKeepOnlyTheNumbersOfTheValue()
        Using oConverter As New Converter()
            ' Only whole non-negative numbers are kept: x and -1 are dropped, and the double space
            ' collapses to one.
            oConverter.Hits = "3 x  7 -1"
            Assert.Equal("3 7", oConverter.Hits)
        End Using
    End Sub

    <Fact>
    Public Sub LogProcessWritesTheCallsToALogFile()
        Dim sFile As String = WriteFile("logged.txt", "text")
        ' The log folder has a fixed location under the temp path and is shared by every run, with
        ' one subfolder per day named yyyyMMdd.
        Dim sLogs As String = Path.Combine(Path.GetTempPath(), "KHFConverterLogs")
        Dim sToday As String = Path.Combine(sLogs, DateTime.Today.ToString("yyyyMMdd"))
        ' The logging job is expected to delete an old day folder but leave the other files in
        ' today's folder alone.
        Directory.CreateDirectory(Path.Combine(sLogs, "20000101"))
        Directory.CreateDirectory(sToday)
        File.WriteAllText(Path.Combine(sToday, "other.txt"), "")
        Using oConverter As New Converter()
            oConverter.LogProcess = True
            oConverter.InputFile = sFile
            oConverter.Execute()
        End Using
        Assert.False(Directory.Exists(Path.Combine(sLogs, "20000101")))
        Assert.True(File.Exists(Path.Combine(sToday, "other.txt")))
        ' Each setter call and the start of Execute are logged in call order, each on its own line
        ' ending in CRLF.
        Assert.Contains(Directory.GetFiles(sToday), Function(sLog) File.ReadAllText(sLog).Contains("Set InputFile to: " & sFile & vbCrLf & "Execute start"))
    End Sub

    <Fact>
    Public Sub TextExtractorReturnsThePlainTextOfAFile()
        ' Plain text keeps its line break, RTF loses all formatting, and a missing file gives
        ' exactly one error and empty output.
        Assert.Equal("Plain words" & vbCrLf & "here", Extract(WriteFile("a.txt", "Plain words" & vbCrLf & "here")).OutputString)
        Assert.Equal("Rich bold words", Extract(WriteFile("a.rtf", RtfText)).OutputString)
        Dim oMissing As TextExtractor = Extract(Path.Combine(msFolder, "missing.txt"))
        Assert.Equal(1, oMissing.ErrorCount)
        Assert.Equal("", oMissing.OutputString)
    End Sub
End Class
