' Part of the search engine replacement (see Server.vb): the index on disk. An index folder
' holds one file, index_a.ix, with every document's name, dates, stored fields and words.
Imports System.IO

Namespace dtSearch.Engine

    Friend Class IndexedDoc
        Public Name As String
        Public DisplayName As String
        Public Created As DateTime
        Public Modified As DateTime
        ''' <summary>
        ''' Removed by a listed removal; still in the file until the index is compressed.
        ''' </summary>
        Public Deleted As Boolean
        Public ReadOnly Fields As New List(Of KeyValuePair(Of String, String))
        ''' <summary>
        ''' In lower case, in the order of the document: the word offsets are their positions.
        ''' </summary>
        Public Words As String()
    End Class

    Friend Class IndexFile
        Private Const FileName As String = "index_a.ix"
        Public ReadOnly Docs As New List(Of IndexedDoc)

        Public Shared Function Create(sFolder As String) As IndexFile
            Directory.CreateDirectory(sFolder)
            Dim oIndex As New IndexFile()
            oIndex.Save(sFolder)
            Return oIndex
        End Function

        ''' <summary>
        ''' Nothing when the folder holds no index.
        ''' </summary>
        Public Shared Function Load(sFolder As String) As IndexFile
            Dim sFile As String = Path.Combine(sFolder, FileName)
            If Not File.Exists(sFile) Then Return Nothing
            Dim oIndex As New IndexFile()
            Using oReader As New BinaryReader(File.OpenRead(sFile))
                For nDoc As Integer = 1 To oReader.ReadInt32()
                    Dim oDoc As New IndexedDoc With {
                        .Name = oReader.ReadString(),
                        .DisplayName = oReader.ReadString(),
                        .Created = DateTime.FromBinary(oReader.ReadInt64()),
                        .Modified = DateTime.FromBinary(oReader.ReadInt64()),
                        .Deleted = oReader.ReadBoolean()}
                    For nField As Integer = 1 To oReader.ReadInt32()
                        oDoc.Fields.Add(New KeyValuePair(Of String, String)(oReader.ReadString(), oReader.ReadString()))
                    Next
                    oDoc.Words = New String(oReader.ReadInt32() - 1) {}
                    For nWord As Integer = 0 To oDoc.Words.Length - 1
                        oDoc.Words(nWord) = oReader.ReadString()
                    Next
                    oIndex.Docs.Add(oDoc)
                Next
            End Using
            Return oIndex
        End Function

        Public Sub Save(sFolder As String)
            Using oWriter As New BinaryWriter(File.Create(Path.Combine(sFolder, FileName)))
                oWriter.Write(Docs.Count)
                For Each oDoc As IndexedDoc In Docs
                    oWriter.Write(oDoc.Name)
                    oWriter.Write(oDoc.DisplayName)
                    oWriter.Write(oDoc.Created.ToBinary())
                    oWriter.Write(oDoc.Modified.ToBinary())
                    oWriter.Write(oDoc.Deleted)
                    oWriter.Write(oDoc.Fields.Count)
                    For Each oField As KeyValuePair(Of String, String) In oDoc.Fields
                        oWriter.Write(oField.Key)
                        oWriter.Write(oField.Value)
                    Next
                    oWriter.Write(oDoc.Words.Length)
                    For Each sWord As String In oDoc.Words
                        oWriter.Write(sWord)
                    Next
                Next
            End Using
        End Sub

        ''' <summary>
        ''' The documents that no listed removal has taken out.
        ''' </summary>
        Public Function LiveDocs() As IEnumerable(Of IndexedDoc)
            Return Docs.Where(Function(oDoc) Not oDoc.Deleted)
        End Function
    End Class

End Namespace
