' Part of the search engine replacement (see Server.vb): the job that creates an index, adds and
' removes documents and compresses it.
Imports System.IO

Namespace dtSearch.Engine

    Public Class IndexJob
        Implements IDisposable

        Public Property IndexPath As String
        Public Property ActionCreate As Boolean
        Public Property ActionAdd As Boolean
        Public Property ActionCompress As Boolean
        Public Property ActionRemoveDeleted As Boolean
        Public Property ActionRemoveListed As Boolean
        ''' <summary>
        ''' A text file with the name of one document to remove on each line.
        ''' </summary>
        Public Property ToRemoveListName As String
        Public Property CreateRelativePaths As Boolean
        ''' <summary>
        ''' CreateCaseSensitive, CreateAccentSensitive and MaxMemToUseMB are never read in this
        ''' stub, so words are always stored in lower case, whereas dtSearch builds a case-sensitive
        ''' index when CreateCaseSensitive is set.
        ''' </summary>
        Public Property CreateCaseSensitive As Boolean
        Public Property CreateAccentSensitive As Boolean
        Public Property MaxMemToUseMB As Integer
        Public Property DataSourceToIndex As DataSource
        ''' <summary>
        ''' The fields whose values are kept in the index and returned with search results.
        ''' </summary>
        Public ReadOnly Property StoredFields As New List(Of String)
        Public ReadOnly Property Errors As New JobErrorInfo

        Public Sub Execute()
            Errors.Clear()
            Dim oIndex As IndexFile = If(ActionCreate, IndexFile.Create(IndexPath), IndexFile.Load(IndexPath))
            If oIndex Is Nothing Then
                Errors.Add(JobErrorInfo.NoIndex, "No index in " & IndexPath)
                Server.Log("IndexJob " & IndexPath & ": no index")
                Return
            End If
            Dim nAdded As Integer = 0
            Dim nRemoved As Integer = 0
            If ActionAdd AndAlso DataSourceToIndex IsNot Nothing Then nAdded = AddDocuments(oIndex)
            If ActionRemoveListed Then nRemoved = RemoveListed(oIndex)
            ' This stub never checks whether indexed files still exist on disk, which dtSearch's
            ' ActionRemoveDeleted does; here that flag only lets compression drop entries already
            ' marked by a listed removal.
            If ActionCompress AndAlso ActionRemoveDeleted Then oIndex.Docs.RemoveAll(Function(oDoc) oDoc.Deleted)
            oIndex.Save(IndexPath)
            Server.Log("IndexJob " & IndexPath & ": " & If(ActionCreate, "created, ", "") & nAdded & " added, " &
                       nRemoved & " removed" & If(ActionCompress, ", compressed", ""))
        End Sub

        ''' <summary>
        ''' A document added again under the same name replaces the earlier one.
        ''' </summary>
        Private Function AddDocuments(oIndex As IndexFile) As Integer
            Dim oSource As DataSource = DataSourceToIndex
            Dim nAdded As Integer = 0
            Dim oPlaces As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
            For nDoc As Integer = 0 To oIndex.Docs.Count - 1
                oPlaces(oIndex.Docs(nDoc).Name) = nDoc
            Next
            oSource.Rewind()
            Do While oSource.GetNextDoc()
                Dim sText As String = If(oSource.DocText, "")
                Dim bHtml As Boolean = LooksLikeHtml(sText)
                If oSource.DocIsFile Then
                    Try
                        sText = ReadDocument(oSource.DocName, bHtml)
                    Catch
                        ' A file that cannot be read is indexed by its name and fields alone.
                        sText = ""
                    End Try
                End If
                Dim oDoc As New IndexedDoc With {
                    .Name = oSource.DocName,
                    .DisplayName = If(oSource.DocDisplayName, ""),
                    .Created = oSource.DocCreatedDate,
                    .Modified = oSource.DocModifiedDate,
                    .Words = IndexWords(sText, bHtml, oSource.DocFields).ToArray()}
                oDoc.Fields.AddRange(FieldPairs(oSource.DocFields).Where(Function(oField) StoredFields.Contains(oField.Key, StringComparer.OrdinalIgnoreCase)))
                Dim nOld As Integer
                If oPlaces.TryGetValue(oDoc.Name, nOld) Then
                    oIndex.Docs(nOld) = oDoc
                Else
                    oPlaces(oDoc.Name) = oIndex.Docs.Count
                    oIndex.Docs.Add(oDoc)
                End If
                nAdded += 1
            Loop
            Return nAdded
        End Function

        Private Function RemoveListed(oIndex As IndexFile) As Integer
            Dim asNames As String()
            Try
                asNames = File.ReadAllLines(ToRemoveListName)
            Catch ex As Exception
                Errors.Add(JobErrorInfo.CannotRead, ex.Message)
                Return 0
            End Try
            Dim nRemoved As Integer = 0
            For Each sName As String In asNames.Where(Function(sLine) sLine.Trim() <> "")
                Dim oDoc As IndexedDoc = oIndex.LiveDocs().FirstOrDefault(Function(oLive) String.Equals(oLive.Name, sName.Trim(), StringComparison.OrdinalIgnoreCase))
                If oDoc Is Nothing Then
                    Errors.Add(JobErrorInfo.NotInIndex, "Not in the index: " & sName)
                Else
                    oDoc.Deleted = True
                    nRemoved += 1
                End If
            Next
            Return nRemoved
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace
