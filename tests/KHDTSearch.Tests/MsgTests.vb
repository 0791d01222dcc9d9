Imports System.IO
Imports System.Text
Imports MsgKit
Imports MsgKit.Enums
Imports Xunit

''' <summary>
''' Builds .msg files with MsgKit and checks how TextExtractor and clsDSElement turn them into text
''' or HTML, and that neither leaves temporary files behind.
''' </summary>
Public Class MsgTests
    Private ReadOnly msFolder As String = Path.Combine(Path.GetTempPath(), "khmsg" & Guid.NewGuid().ToString("N"))

    ''' <summary>
    ''' Every message gets the same sender, two recipients and a fixed send time, so the header text
    ''' can be compared exactly. fSetup adds attachments or an RTF body before the message is saved.
    ''' </summary>
    Private Function MakeMsg(sName As String, sSubject As String, sBody As String, Optional fSetup As Action(Of Email) = Nothing) As String
        Directory.CreateDirectory(msFolder)
        Dim sFile As String = Path.Combine(msFolder, sName)
        Using oMail As New Email(New Sender("alice@example.com", "Alice Sender"), sSubject, False, False, False)
            oMail.BodyText = sBody
            oMail.SentOn = New DateTime(2024, 3, 5, 10, 20, 30)
            oMail.Recipients.AddTo("bob@example.com", "Bob Two", AddressType.Smtp, MapiObjectType.MAPI_MAILUSER, RecipientRowDisplayType.MessagingUser)
            oMail.Recipients.AddTo("carol@example.com", "Carol Three", AddressType.Smtp, MapiObjectType.MAPI_MAILUSER, RecipientRowDisplayType.MessagingUser)
            If fSetup IsNot Nothing Then fSetup(oMail)
            oMail.Save(sFile)
        End Using
        Return sFile
    End Function

    ''' <summary>
    ''' The temp folder's files that the message jobs make: temp names and attachments written out.
    ''' </summary>
    Private Shared Function TempFiles() As String()
        ' Names that start with tmp and end with .tmp, plus GUID-shaped names, are the patterns
        ' compared before and after each job.
        Return Directory.GetFiles(Path.GetTempPath(), "tmp*.tmp").Concat(Directory.GetFiles(Path.GetTempPath(), "????????-????-????-????-*")).ToArray()
    End Function

    ''' <summary>
    ''' Setting DocName to a message makes the element build its own HTML rather than treat the
    ''' message as a document file. The temp-file snapshot is taken around that step.
    ''' </summary>
    Private Shared Function DocText(sFile As String) As String
        Dim asTemp As String() = TempFiles()
        Dim oElement As New clsDSElement()
        oElement.DocName = sFile
        Assert.False(oElement.DocIsFile())
        Assert.Empty(TempFiles().Except(asTemp))
        Return oElement.DocText
    End Function

    <Fact>
    Public Sub TextExtractorTurnsAMessageAndItsAttachmentsIntoText()
        Dim sNested As String = MakeMsg("nested.msg", "Inner subject", "Inner body words")
        Dim sMain As String = MakeMsg("main.msg", "Quarterly report", "Main body words",
            Sub(oMail)
                oMail.Attachments.Add(New MemoryStream(Encoding.UTF8.GetBytes("Attached text words")), "notes.txt")
                oMail.Attachments.Add(New MemoryStream(Encoding.UTF8.GetBytes("PICTURE BYTES")), "picture.png")
                oMail.Attachments.Add(sNested)
            End Sub)
        ' The snapshot is taken after the messages are built, so only the extraction's own temp
        ' files count.
        Dim asTemp As String() = TempFiles()
        Dim oExtractor As TextExtractor = ConverterTests.Extract(sMain)
        Assert.Equal(0, oExtractor.ErrorCount)
        Assert.Empty(TempFiles().Except(asTemp))
        ' The header lines are From with the address, To with both addresses after two spaces, and
        ' Sent as dd MMM yyyy HH:mm:ss, followed by the subject and then the body.
        Dim sHead As String = "From: alice@example.com" & vbCrLf & "To:  bob@example.com, carol@example.com" & vbCrLf & "Sent: 05 Mar 2024 10:20:30" & vbCrLf
        Assert.StartsWith(sHead & "Quarterly report" & vbCrLf & "Main body words", oExtractor.OutputString)
        ' The text attachment follows after a blank line, and the nested message follows after
        ' another blank line with its own header. The png attachment is left out.
        Assert.Contains(vbCrLf & vbCrLf & "Attached text words" & vbCrLf & vbCrLf & sHead & "Inner subject" & vbCrLf & "Inner body words", oExtractor.OutputString)
        Assert.DoesNotContain("PICTURE", oExtractor.OutputString)
        Dim sNoMessage As String = Path.Combine(msFolder, "plain.msg")
        File.WriteAllText(sNoMessage, "This is no message.")
        Dim oNoMessage As TextExtractor = ConverterTests.Extract(sNoMessage)
        ' A file with the .msg extension that is not a message gives two errors and no text.
        Assert.Equal(2, oNoMessage.ErrorCount)
        Assert.Equal("", oNoMessage.OutputString)
        ' An attachment whose name is too long for the temp folder cannot be written out.
        Dim sLongName As String = MakeMsg("long.msg", "Long", "Body", Sub(oMail) oMail.Attachments.Add(New MemoryStream(Encoding.UTF8.GetBytes("text")), New String("n"c, 240) & ".txt"))
        Dim oLongName As TextExtractor = ConverterTests.Extract(sLongName)
        ' One error is enough to lose the whole output, not only that attachment.
        Assert.Equal(1, oLongName.ErrorCount)
        Assert.Equal("", oLongName.OutputString)
    End Sub

    <Fact>
    Public Sub MessageElementGetsHtmlWithItsHeaderAndAMirrorThatIsReused()
        Dim sMsg As String = MakeMsg("text.msg", "Text subject", "Main body words")
        Dim sText As String = DocText(sMsg)
        ' The HTML opens with the header fields between the [[ Fields and ]] Fields comments, and
        ' the body follows the closing comment. Recipients are shown as display names joined by
        ' <br>.
        Assert.StartsWith("<html><body><!-- [[ Fields-->", sText)
        Assert.Matches("Alice Sender(.|\n)*Text subject(.|\n)*Bob Two<br>Carol Three(.|\n)*Sent Date: (.|\n)*2024(.|\n)*<!-- \]\] Fields-->Main body words", sText)
        ' The HTML is also saved as a UTF-16 mirror file next to the message, named after it with
        ' the suffix _mirror.mir.
        Dim sMirror As String = Path.Combine(msFolder, "text_mirror.mir")
        Assert.Equal(sText, File.ReadAllText(sMirror, Encoding.Unicode))
        ' The mirror takes the message's last-write time. Ticks are 100 ns, so dividing by 10
        ' compares the two times to the microsecond.
        Assert.Equal(File.GetLastWriteTimeUtc(sMsg).Ticks \ 10, File.GetLastWriteTimeUtc(sMirror).Ticks \ 10)
        Dim dMirror As DateTime = File.GetLastWriteTimeUtc(sMirror)
        ' Changing the mirror's content but restoring its time shows that a mirror with a matching
        ' time is read back rather than rebuilt.
        File.WriteAllText(sMirror, "<html><body>changed</body></html>", Encoding.Unicode)
        File.SetLastWriteTimeUtc(sMirror, dMirror)
        Assert.Equal("<html><body>changed</body></html>", DocText(sMsg))
        ' Once the message is newer than the mirror, the mirror is rebuilt from the message.
        File.SetLastWriteTimeUtc(sMsg, DateTime.UtcNow.AddHours(1))
        Assert.Equal(sText, DocText(sMsg))
    End Sub

    <Fact>
    Public Sub RtfBodyBecomesHtmlThroughTheConverter()
        ' With an empty BodyText and an RTF body, the body appears after the fields block as
        ' converted markup.
        Dim sMsg As String = MakeMsg("rtf.msg", "Rtf subject", "", Sub(oMail) oMail.BodyRtf = "{\rtf1\ansi{\fonttbl\f0\fswiss Arial;}\f0 Rich {\b bold} words\par}")
        Dim sText As String = DocText(sMsg)
        Assert.StartsWith("<html><body><!-- [[ Fields-->", sText)
        Assert.Matches("<!-- \]\] Fields-->(.|\n)*Rich <[^>]+>bold</[^>]+> words(.|\n)*</body></html>$", sText)
    End Sub

    <Fact>
    Public Sub StoredMessageIsFoundByAWordOfItsBody()
        Dim sMsg As String = MakeMsg("text.msg", "Text subject", "Main body words")
        Dim sIndex As String = Path.Combine(msFolder, "index")
        Assert.True(New cServer(sIndex).CheckIndex(sIndex))
        Assert.True(IndexTests.Store(sIndex, IndexTests.Element(sMsg, Nothing)))
        ' Both words are found, in either order, in the indexed message's body, and Name is the
        ' message's path.
        Assert.Equal(sMsg, CStr(IndexTests.Search(sIndex, "body main").Element("Item").Element("Name")))
    End Sub
End Class
