' Part of the search engine replacement (see Server.vb): searches, their results, and the list of
' an index's words.
Imports System.Text.RegularExpressions
Imports System.Xml.Linq

Namespace dtSearch.Engine

    ''' <summary>
    ''' The callers pass numbers. A request is always read as words that must all occur.
    ''' </summary>
    Public Enum SearchFlags
        None = 0
    End Enum

    Public Class SearchJob
        Implements IDisposable

        Public ReadOnly Property IndexesToSearch As New List(Of String)
        ''' <summary>
        ''' Words that must all occur in a document, without case; * and ? are wildcards.
        ''' </summary>
        Public Property Request As String
        Public Property SearchFlags As SearchFlags
        ''' <summary>
        ''' Above 0: only this many of the best documents are kept.
        ''' </summary>
        Public Property MaxFilesToRetrieve As Integer
        ''' <summary>
        ''' Above 0: the search stops once this many documents are found, with error 120.
        ''' </summary>
        Public Property AutoStopLimit As Integer
        Public ReadOnly Property Errors As New JobErrorInfo
        Public Property Results As SearchResults

        Public Function Execute() As Boolean
            Errors.Clear()
            Dim aoTerms As List(Of Regex) = Regex.Matches(If(Request, ""), "[\p{L}\p{N}*?]+").Cast(Of Match)().
                Select(Function(oTerm) Wildcard(oTerm.Value)).ToList()
            Dim aFound As New List(Of SearchResultItem)
            For Each sIndex As String In IndexesToSearch
                Dim oIndex As IndexFile = IndexFile.Load(sIndex)
                If oIndex Is Nothing Then
                    Errors.Add(JobErrorInfo.NoIndex, "No index in " & sIndex)
                    Server.Log("SearchJob " & sIndex & ": no index")
                    Return False
                End If
                For Each oDoc As IndexedDoc In oIndex.LiveDocs()
                    Dim aHits As New List(Of Integer)
                    Dim abMatched(aoTerms.Count - 1) As Boolean
                    For nWord As Integer = 0 To oDoc.Words.Length - 1
                        Dim bHit As Boolean = False
                        For nTerm As Integer = 0 To aoTerms.Count - 1
                            If aoTerms(nTerm).IsMatch(oDoc.Words(nWord)) Then
                                abMatched(nTerm) = True
                                bHit = True
                            End If
                        Next
                        If bHit Then aHits.Add(nWord)
                    Next
                    If aoTerms.Count > 0 AndAlso abMatched.All(Function(bMatched) bMatched) Then
                        aFound.Add(New SearchResultItem(oDoc, aHits))
                        If AutoStopLimit > 0 AndAlso aFound.Count >= AutoStopLimit Then
                            Errors.Add(JobErrorInfo.SearchLimitReached, "The search stopped after " & AutoStopLimit & " documents.")
                            Exit For
                        End If
                    End If
                Next
                If Errors.Count > 0 Then Exit For
            Next
            Dim aBest As IEnumerable(Of SearchResultItem) = aFound.OrderByDescending(Function(oItem) oItem.Hits.Count)
            If MaxFilesToRetrieve > 0 Then aBest = aBest.Take(MaxFilesToRetrieve)
            Results = New SearchResults(aBest.ToList())
            Server.Log("SearchJob " & String.Join(", ", IndexesToSearch) & " for """ & Request & """: " & aFound.Count & " found")
            Return True
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Friend Class SearchResultItem
        Public ReadOnly Doc As IndexedDoc
        Public ReadOnly Hits As List(Of Integer)

        Public Sub New(oDoc As IndexedDoc, aHits As List(Of Integer))
            Doc = oDoc
            Hits = aHits
        End Sub
    End Class

    Public Class SearchResults
        Implements IDisposable

        Private ReadOnly maItems As List(Of SearchResultItem)

        Friend Sub New(aItems As List(Of SearchResultItem))
            maItems = aItems
        End Sub

        ''' <summary>
        ''' One Item element for each document found, best first. Hits holds the word offsets of
        ''' its hits, as FileConverter.Hits numbers them.
        ''' </summary>
        Public Function SerializeAsXml() As String
            Dim oResults As New XElement("SearchResults", New XAttribute("Count", maItems.Count))
            For Each oItem As SearchResultItem In maItems
                oResults.Add(New XElement("Item",
                    New XElement("Name", oItem.Doc.Name),
                    New XElement("DisplayName", oItem.Doc.DisplayName),
                    New XElement("HitCount", oItem.Hits.Count),
                    New XElement("Hits", String.Join(" ", oItem.Hits)),
                    New XElement("Created", oItem.Doc.Created.ToString("s")),
                    New XElement("Modified", oItem.Doc.Modified.ToString("s")),
                    New XElement("Fields", oItem.Doc.Fields.Select(Function(oField) New XElement("Field", New XAttribute("Name", oField.Key), oField.Value)))))
            Next
            Return oResults.ToString()
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class WordListBuilder
        Implements IDisposable

        Private moIndex As IndexFile
        Private masWords As New List(Of String)

        Public Function OpenIndex(sIndexPath As String) As Boolean
            moIndex = IndexFile.Load(sIndexPath)
            Return moIndex IsNot Nothing
        End Function

        ''' <summary>
        ''' Lists the distinct words of the open index that match the pattern (* and ? are
        ''' wildcards), sorted, at most nLimit of them.
        ''' </summary>
        Public Sub ListMatchingWords(sPattern As String, nLimit As Integer, nFlags As Integer, nFuzziness As Integer)
            masWords = New List(Of String)
            If moIndex Is Nothing Then Return
            Dim oPattern As Regex = Wildcard(sPattern)
            Dim aWords As IEnumerable(Of String) = moIndex.LiveDocs().SelectMany(Function(oDoc) oDoc.Words).Distinct().
                Where(Function(sWord) oPattern.IsMatch(sWord)).OrderBy(Function(sWord) sWord, StringComparer.Ordinal)
            If nLimit > 0 Then aWords = aWords.Take(nLimit)
            masWords = aWords.ToList()
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return masWords.Count
            End Get
        End Property

        ''' <summary>
        ''' Counts from 0; throws when n is out of range.
        ''' </summary>
        Public Function GetNthWord(n As Integer) As String
            Return masWords(n)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace
