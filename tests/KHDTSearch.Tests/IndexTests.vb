Imports System.IO
Imports Xunit

''' <summary>
''' Each test builds an index in a fresh temp folder through cServer and reads it back through
''' DocumentSearch or cWordListBuilder. The shared helpers are also used by ConverterTests and
''' MsgTests.
''' </summary>
Public Class IndexTests
    Private ReadOnly msFolder As String = Path.Combine(Path.GetTempPath(), "khidx" & Guid.NewGuid().ToString("N"))
    Private ReadOnly msIndex As String = Path.Combine(msFolder, "index")

    ''' <summary>
    ''' When sText is Nothing, DocText is left unset and the element reads its document from
    ''' DocName. Every element gets an Author field, whose value becomes searchable words.
    ''' </summary>
    Friend Shared Function Element(sName As String, sText As String, Optional sAuthor As String = "Smith") As clsDSElement
        Dim oElement As New clsDSElement()
        oElement.DocName = sName
        oElement.DocDisplayName = Path.GetFileName(sName)
        If sText IsNot Nothing Then oElement.DocText = sText
        oElement.AddDocField("Author", sAuthor)
        Return oElement
    End Function

    ''' <summary>
    ''' All elements go into a single StoreDS call, and its Boolean result is what the tests assert
    ''' on.
    ''' </summary>
    Friend Shared Function Store(sIndex As String, ParamArray aoElements As clsDSElement()) As Boolean
        Dim oDS As New clsDS()
        For Each oElement As clsDSElement In aoElements
            oDS.AddElement(oElement)
        Next
        Return New cServer(sIndex).StoreDS(sIndex, oDS)
    End Function

    ''' <summary>
    ''' The search returns an XML string with one Item per document. The second argument 0 leaves
    ''' the count to the engine's own limit, as the MaxResults test shows.
    ''' </summary>
    Friend Shared Function Search(sIndex As String, sRequest As String) As XElement
        Dim oSearch As New DocumentSearch()
        oSearch.AddIndex(sIndex)
        Return XElement.Parse(oSearch.Search(sRequest, 0))
    End Function

    ''' <summary>
    ''' The names are sorted so the assertions do not depend on the order the search returns them
    ''' in.
    ''' </summary>
    Private Function Names(sRequest As String) As String()
        Return Search(msIndex, sRequest).Elements("Item").Select(Function(oItem) CStr(oItem.Element("DisplayName"))).OrderBy(Function(s) s).ToArray()
    End Function

    ''' <summary>
    ''' alpha and beta from their DocText, notes.txt from its file.
    ''' </summary>
    Private Sub BuildIndex()
        Directory.CreateDirectory(msFolder)
        Dim sFile As String = Path.Combine(msFolder, "notes.txt")
        File.WriteAllText(sFile, "A quick note about the brown fox.")
        ' CheckIndex creates the index when it is missing, which shows as index_a.ix appearing.
        ' Without it, stores fail.
        Assert.True(New cServer(msIndex).CheckIndex(msIndex))
        Assert.True(File.Exists(Path.Combine(msIndex, "index_a.ix")))
        Dim oFile As clsDSElement = Element(sFile, Nothing, "Jones")
        ' notes.txt has no DocText, so it must be treated as a file for its words to be read from
        ' disk.
        Assert.True(oFile.DocIsFile())
        Assert.True(Store(msIndex, Element("alpha", "The quick brown fox jumps."), Element("beta", "A slow green turtle."), oFile))
    End Sub

    <Fact>
    Public Sub StoredDocumentsAreFoundByAllTheirWordsWithTheirStoredFields()
        BuildIndex()
        ' Matching ignores case and requires every word of the request. Both quick and fox occur
        ' in alpha and notes.txt, while quick and turtle never share a document.
        Assert.Equal({"alpha", "notes.txt"}, Names("QUICK fox"))
        ' tur* matches turtle and gr?en matches green, each against a whole word.
        Assert.Equal({"beta"}, Names("tur* gr?en"))
        Assert.Empty(Names("quick turtle"))
        Dim oNotes As XElement = Search(msIndex, "note").Element("Item")
        Assert.Equal(Path.Combine(msFolder, "notes.txt"), CStr(oNotes.Element("Name")))
        Assert.Equal("Jones", CStr(oNotes.Element("Fields").Elements("Field").Single(Function(oField) CStr(oField.Attribute("Name")) = "Author")))
        ' Field values are words of the document too; a document stored again replaces the old one.
        Assert.Equal({"notes.txt"}, Names("jones"))
        ' Storing alpha again replaces its words, so quick fox no longer finds it.
        Assert.True(Store(msIndex, Element("alpha", "Now a lazy dog.")))
        Assert.Equal({"notes.txt"}, Names("quick fox"))
    End Sub

    <Fact>
    Public Sub DeleteListTakesListedDocumentsOutAndCompressKeepsTheOthers()
        BuildIndex()
        Dim sList As String = Path.Combine(msFolder, "remove.txt")
        ' A name that was never indexed is skipped, and the job still succeeds.
        File.WriteAllLines(sList, {"alpha", "never-indexed"})
        Dim oServer As New cServer(msIndex)
        Assert.True(oServer.DeleteList(msIndex, sList))
        Assert.Equal({"notes.txt"}, Names("quick fox"))
        ' The size is taken after the delete, so any shrink asserted below comes only from
        ' CompressIndex, and the remaining documents must survive it.
        Dim nSize As Long = New FileInfo(Path.Combine(msIndex, "index_a.ix")).Length
        Assert.True(oServer.CompressIndex(msIndex))
        Assert.True(New FileInfo(Path.Combine(msIndex, "index_a.ix")).Length < nSize)
        Assert.Equal({"notes.txt"}, Names("quick fox"))
        Assert.Equal({"beta"}, Names("turtle"))
    End Sub

    <Fact>
    Public Sub WordListListsTheMatchingWordsOfTheIndex()
        BuildIndex()
        Using oList As New cWordListBuilder()
            Assert.True(oList.OpenIndex(msIndex))
            ' The words containing an o are about, brown, fox, jones, note and slow. The limit of
            ' 3 keeps the first three in alphabetical order.
            oList.ListMatchingWords("*o*", 3)
            Assert.Equal(3, oList.WordCount())
            Assert.Equal({"about", "brown", "fox"}, Enumerable.Range(0, 3).Select(Function(n) oList.GetNthWord(n)))
            ' Asking past the end returns an empty string.
            Assert.Equal("", oList.GetNthWord(3))
        End Using
        Assert.False(New cWordListBuilder().OpenIndex(Path.Combine(msFolder, "none")))
    End Sub

    <Fact>
    Public Sub JobsFailWithoutAnIndexOrADocument()
        ' No CheckIndex has run yet, so the store, the delete and the search all find no index.
        ' Once the index exists, storing zero elements still fails.
        Assert.False(Store(msIndex, Element("alpha", "text")))
        Assert.False(New cServer(msIndex).DeleteList(msIndex, Path.Combine(msFolder, "list.txt")))
        Dim oSearch As New DocumentSearch()
        oSearch.AddIndex(msIndex)
        Assert.Equal("", oSearch.Search("text", 0))
        Assert.True(New cServer(msIndex).CheckIndex(msIndex))
        Assert.False(Store(msIndex))
    End Sub

    <Fact>
    Public Sub MaxResultsExceededWhenMoreDocumentsMatchThanTheAutoStopLimit()
        Assert.True(New cServer(msIndex).CheckIndex(msIndex))
        ' 25001 matches is one more than the 25000 at which the search stops counting.
        Assert.True(Store(msIndex, Enumerable.Range(0, 25001).Select(Function(n) Element("doc" & n, "common")).ToArray()))
        Dim oSearch As New DocumentSearch()
        oSearch.AddIndex(msIndex)
        Assert.Equal("25000", CStr(XElement.Parse(oSearch.Search("common", 0)).Attribute("Count")))
        Assert.True(oSearch.MaxResultsExceeded)
        ' A positive second argument caps the count below that limit.
        Assert.Equal("2", CStr(XElement.Parse(oSearch.Search("common", 2)).Attribute("Count")))
        oSearch.Search("nothing", 0)
        ' The flag describes only the most recent search.
        Assert.False(oSearch.MaxResultsExceeded)
    End Sub

    <Fact>
    Public Sub AddDocFieldKeepsFieldsSortedAndTakesNewValuesForNamesMatchedWithoutCase()
        Dim oElement As New clsDSElement()
        oElement.AddDocField("Title", "Q3")
        oElement.AddDocField("author", "Smith")
        oElement.AddDocField("Empty", "")
        ' Names match without case, so the later AUTHOR replaces the value but the first spelling
        ' is kept. Fields are sorted by name ignoring case, an empty value is stored as one space,
        ' and a tab inside a value becomes a space, which keeps the tab-separated pairs aligned.
        oElement.AddDocField("AUTHOR", "Jones" & vbTab & "Jr")
        Assert.Equal(String.Join(vbTab, "author", "Jones Jr", "Empty", " ", "Title", "Q3"), oElement.DocFields())
        Assert.Equal(String.Join(vbTab, "author", "Empty", "Title"), oElement.DocFieldList())
    End Sub
End Class
