' Runs full-text searches over a set of index folders through the dtSearch engine and returns the
' hits as XML. The constructor routes engine debug logging to the temp folder. AddIndex collects
' paths, and each Search call searches every path collected so far. Search clears the
' MaxResultsExceeded flag on entry and may set it again.
Imports System.IO

Imports dtSearch.Engine
Public Class DocumentSearch
    Dim msIndices As String() = {}
    Dim mbMaxResultsExceeded As Boolean
    Public Sub New()
        Dim sDebugLogPath As String = Path.GetTempPath()
        ' Ensures a trailing backslash so the log file names join cleanly onto the temp path.
        If Right(sDebugLogPath, 1) <> "\" Then sDebugLogPath += "\"
        Server.SetDebugLogging(sDebugLogPath + "dtLocationCreateCrash.log", CType(4096, DebugLogFlags))
        Server.SetDebugLogging(sDebugLogPath + "dtLocationDebug.log", CType(2, DebugLogFlags))
        mbMaxResultsExceeded = False
    End Sub

    Public ReadOnly Property MaxResultsExceeded As Boolean
        Get
            MaxResultsExceeded = mbMaxResultsExceeded
        End Get
    End Property
    Public Sub AddIndex(sPath As String)
        ' Grows the array by one slot: with 0 entries, ReDim to upper bound 0 gives length 1, and
        ' the next line fills index 0.
        ReDim Preserve msIndices(msIndices.Length)
        msIndices(msIndices.Length - 1) = sPath
    End Sub

    Public Function Search(sSearch As String, lngMaxResult As Integer) As String
        mbMaxResultsExceeded = False
        Dim oJ As New SearchJob()
        ' Zero or a negative value leaves MaxFilesToRetrieve at the engine's default.
        If lngMaxResult > 0 Then oJ.MaxFilesToRetrieve = lngMaxResult
        oJ.AutoStopLimit = 25000          ' MaxFilesToRetrieve is the only final limit

        For Each sIndex As String In msIndices
            oJ.IndexesToSearch.Add(sIndex)
        Next
        oJ.Request = sSearch
        oJ.SearchFlags = CType(39168, SearchFlags)

        ' A failed run yields an empty string, the same result a failed XML serialization gives
        ' below.
        If oJ.Execute = False Then
            Try : oJ.Dispose() : Catch : End Try
            oJ = Nothing
            Return ""
        End If
        If oJ.Errors.Count > 0 Then
            ' Only the first error's code is checked.
            If oJ.Errors.Code(0) = 120 Then
                mbMaxResultsExceeded = True
            End If
        End If
        Dim oResults As SearchResults = oJ.Results
        Dim sResults As String = ""
        Try
            sResults = oResults.SerializeAsXml()
        Catch
        End Try

        Try : oJ.Dispose() : Catch : End Try
        oJ = Nothing

        Try : oResults.Dispose() : Catch : End Try
        oResults = Nothing

        Return sResults

    End Function
End Class
