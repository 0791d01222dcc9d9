' Does what the calling program does: indexes every file of a folder, then searches the index
' and prints the XML of the documents found.
' Usage: KHDTSearch.Example.exe <index folder> <documents folder> <request>
Imports System.IO

Module Program
    Function Main(asArgs As String()) As Integer
        If asArgs.Length <> 3 Then
            Console.Error.WriteLine("Usage: KHDTSearch.Example.exe <index folder> <documents folder> <request>")
            Return 2
        End If
        Dim sIndex As String = asArgs(0)
        Dim oServer As New cServer(sIndex)
        If Not oServer.CheckIndex(sIndex) Then
            Console.Error.WriteLine("Cannot create the index in " & sIndex)
            Return 1
        End If

        Dim oDS As New clsDS()
        For Each sFile As String In Directory.GetFiles(asArgs(1))
            Dim oElement As New clsDSElement()
            oElement.DocName = Path.GetFullPath(sFile)
            oElement.DocDisplayName = Path.GetFileName(sFile)
            oElement.DocCreatedDate = File.GetCreationTime(sFile)
            oElement.DocModifiedDate = File.GetLastWriteTime(sFile)
            oElement.AddDocField("Extension", Path.GetExtension(sFile))
            oElement.AddDocField("Size", New FileInfo(sFile).Length.ToString())
            oDS.AddElement(oElement)
        Next
        If Not oServer.StoreDS(sIndex, oDS) Then
            Console.Error.WriteLine("Cannot add the documents of " & asArgs(1) & " to the index")
            Return 1
        End If

        Dim oSearch As New DocumentSearch()
        oSearch.AddIndex(sIndex)
        Console.WriteLine(oSearch.Search(asArgs(2), 0))
        Return 0
    End Function
End Module
