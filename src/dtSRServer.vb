' Wraps dtSearch index jobs that create, add to, compress and prune an index, plus a disposable
' wrapper for listing indexed words. cServer's constructor enables engine debug logging and
' records whether that setup threw, which Initialised reports. CompressIndex, CheckIndex,
' DeleteList and StoreDS each build an IndexJob with different action flags. Each then runs the
' same retry loop, which raises the memory cap after every run that reports errors and gives up
' once the cap passes 8191 MB. cWordListBuilder opens one index, lists matching words by position,
' and owns its engine object until Dispose.
Imports dtSearch.Engine

Imports System.IO

Public Class cServer
    Private mbInitialised As Boolean = False

    Public Sub New(strIndexLocation As String)

        Try
            Dim sDebugLogPath As String = Path.GetTempPath()
            If Right(sDebugLogPath, 1) <> "\" Then sDebugLogPath += "\"
            If Right(strIndexLocation, 1) <> "\" Then strIndexLocation += "\"

            ' Two log files are set up with different flag values, the same as in DocumentSearch.
            Server.SetDebugLogging(sDebugLogPath + "dtLocationCreateCrash.log", CType(4096, DebugLogFlags))
            Server.SetDebugLogging(sDebugLogPath + "dtLocationDebug.log", CType(2, DebugLogFlags))

            ' Reached only if both logging calls complete without throwing.
            mbInitialised = True
        Catch ex As Exception
            mbInitialised = False
        End Try
        If Not mbInitialised Then
            GC.Collect()
        End If
    End Sub


    Function Initialised() As Boolean
        Initialised = mbInitialised
    End Function

    ''' <summary>
    ''' Runs a job with only the compress and remove-deleted actions on the existing index. Returns
    ''' False if Execute throws or if errors persist at the largest memory setting.
    ''' </summary>
    Public Function CompressIndex(strIndexLocation As String) As Boolean
        ' Compress the index and remove deleted documents.

        Dim oErrors As JobErrorInfo = Nothing
        Dim oJ As IndexJob
        ' Normalizes to a trailing backslash before the path is handed to the job.
        If Right(strIndexLocation, 1) <> "\" Then strIndexLocation += "\"
        oJ = New IndexJob()
        oJ.IndexPath = strIndexLocation

        oJ.ActionCreate = False

        oJ.ActionCompress = True
        oJ.ActionAdd = False

        oJ.ActionRemoveDeleted = True

        oJ.CreateRelativePaths = False    ' in this index we can ALWAYS use full paths including share name.

        oJ.CreateCaseSensitive = False
        oJ.CreateAccentSensitive = False

        ' Memory cap in MB. Each run that reports errors retries with 512 more, so caps go 1024,
        ' 1536, ... 8192. Errors at 8192 exceed 8191 and end the method with False, after at most
        ' 15 runs.
        Dim nMem As Integer = 1024
        Do
            Try
                oJ.MaxMemToUseMB = nMem
                oJ.Execute()
            Catch ex As Exception
                Try
                    oJ.Dispose()
                Catch
                End Try
                Return False
            End Try

            ' Any error here, whatever its code, counts as failure and forces another run.
            oErrors = oJ.Errors
            If oErrors.Count = 0 Then Exit Do

            If nMem > 8191 Then
                Try : oErrors.Dispose() : Catch : End Try
                Try : oJ.Dispose() : Catch : End Try
                Return False
            End If

            nMem += 512
        Loop

        ' At this point oErrors is the last run's error object, whose Count was 0.
        If oErrors IsNot Nothing Then
            Try : oErrors.Dispose() : Catch : End Try
            oErrors = Nothing
        End If
        If oJ IsNot Nothing Then
            Try : oJ.Dispose() : Catch : End Try
            oJ = Nothing
        End If
        Return True

    End Function


    ''' <summary>
    ''' Returns True at once if index_a.ix already exists. Otherwise it creates a HomeDir subfolder
    ''' and runs a create-and-add job in the same memory retry loop.
    ''' </summary>
    Public Function CheckIndex(strIndexLocation As String) As Boolean
        Dim oErrors As JobErrorInfo = Nothing
        Dim oJ As IndexJob
        If Right(strIndexLocation, 1) <> "\" Then strIndexLocation += "\"
        If File.Exists(strIndexLocation + "index_a.ix") Then
            Return True
        End If

        If Not Directory.Exists(strIndexLocation + "HomeDir") Then
            Directory.CreateDirectory(strIndexLocation + "HomeDir")
        End If
        oJ = New IndexJob()
        oJ.IndexPath = strIndexLocation

        oJ.ActionCreate = True

        oJ.ActionCompress = False
        oJ.ActionAdd = True

        oJ.ActionRemoveDeleted = False

        ' Unlike CompressIndex and DeleteList, this job stores relative paths.
        oJ.CreateRelativePaths = True

        oJ.CreateCaseSensitive = False
        oJ.CreateAccentSensitive = False

        Dim nMem As Integer = 1024
        Do
            Try
                oJ.MaxMemToUseMB = nMem
                oJ.Execute()
            Catch ex As Exception
                Try
                    oJ.Dispose()
                Catch
                End Try
                Return False
            End Try

            oErrors = oJ.Errors
            If oErrors.Count = 0 Then Exit Do

            If nMem > 8191 Then
                Try : oErrors.Dispose() : Catch : End Try
                Try : oJ.Dispose() : Catch : End Try
                Return False
            End If

            nMem += 512
        Loop

        If oErrors IsNot Nothing Then
            Try : oErrors.Dispose() : Catch : End Try
            oErrors = Nothing
        End If
        If oJ IsNot Nothing Then
            Try : oJ.Dispose() : Catch : End Try
            oJ = Nothing
        End If
        Return True

    End Function

    ''' <summary>
    ''' Removes from the index the documents listed under the name sDeleteList, passed as
    ''' ToRemoveListName. Returns False if the job cannot be built or configured, if Execute throws,
    ''' or if unaccepted errors remain at the largest memory setting.
    ''' </summary>
    Function DeleteList(strIndexLocation As String, sDeleteList As String) As Boolean
        Dim oErrors As JobErrorInfo = Nothing
        Dim oJ As IndexJob
        Try
            oJ = New IndexJob
        Catch ex As Exception
            Return False
        End Try

        If Right(strIndexLocation, 1) <> "\" Then strIndexLocation += "\"
        Try
            oJ.IndexPath = strIndexLocation

            oJ.ActionCreate = False

            oJ.ActionCompress = False
            oJ.ActionAdd = False

            oJ.ActionRemoveDeleted = False
            ' Removing listed documents is the only action enabled for this job.
            oJ.ActionRemoveListed = True
            oJ.CreateRelativePaths = False    ' in this index we can ALWAYS use full paths including share name.

            oJ.CreateCaseSensitive = False
            oJ.CreateAccentSensitive = False

            oJ.ToRemoveListName = sDeleteList
        Catch ex As Exception
            oJ = Nothing : GC.Collect()
            Return False
        End Try

        Dim nMem As Integer = 1024
        Do
            Try
                oJ.MaxMemToUseMB = nMem
                oJ.Execute()
            Catch ex As Exception
                If oJ IsNot Nothing Then
                    Try : oJ.Dispose() : Catch : End Try
                    oJ = Nothing
                End If
                Return False
            End Try
            oErrors = oJ.Errors
            Dim bFound As Boolean = False
            ' Error codes 0 and 16 are tolerated, and any other code sets bFound and triggers
            ' another run with more memory. For example, an error list holding only code 16 exits
            ' the loop as success.
            For nErr As Integer = 0 To oErrors.Count - 1
                If (oErrors.Code(nErr) <> 16) And
                        (oErrors.Code(nErr) <> 0) Then
                    bFound = True
                End If
            Next

            If Not bFound Then Exit Do

            If nMem > 8191 Then
                Try : oErrors.Dispose() : Catch : End Try
                Try : oJ.Dispose() : Catch : End Try
                Return False
            End If

            nMem += 512
        Loop

        If oErrors IsNot Nothing Then
            Try : oErrors.Dispose() : Catch : End Try
            oErrors = Nothing
        End If
        If oJ IsNot Nothing Then
            Try : oJ.Dispose() : Catch : End Try
            oJ = Nothing
        End If
        Return True

    End Function


    ''' <summary>
    ''' Adds documents supplied by oDS to an existing index, storing the fields named in
    ''' oDS.StoreFields. A failure while configuring disposes the job and returns False.
    ''' </summary>
    Public Function StoreDS(strIndexLocation As String, oDS As clsDS) As Boolean
        Dim oErrors As JobErrorInfo = Nothing
        Dim oJ As IndexJob
        Try
            oJ = New IndexJob()
        Catch ex As Exception
            Return False
        End Try

        If Right(strIndexLocation, 1) <> "\" Then strIndexLocation += "\"

        Try
            oJ.IndexPath = strIndexLocation

            oJ.ActionCreate = False

            oJ.ActionCompress = False
            oJ.ActionAdd = True

            oJ.ActionRemoveDeleted = False

            oJ.CreateRelativePaths = True

            oJ.CreateCaseSensitive = False
            oJ.CreateAccentSensitive = False

            oJ.DataSourceToIndex = oDS
            For Each sField As String In oDS.StoreFields
                oJ.StoredFields.Add(sField)
            Next
        Catch ex As Exception
            If oJ IsNot Nothing Then
                Try : oJ.Dispose() : Catch : End Try
                oJ = Nothing
            End If
            GC.Collect()
            Return False
        End Try

        Dim nMem As Integer = 1024
        Do
            Try
                oJ.MaxMemToUseMB = nMem
                oJ.Execute()
            Catch ex As Exception
                Try : oJ.Dispose() : Catch : End Try
                oJ = Nothing
                Return False
            End Try

            ' As in CompressIndex, any reported error forces a retry with 512 MB more.
            oErrors = oJ.Errors
            If oErrors.Count = 0 Then Exit Do

            If nMem > 8191 Then
                Try : oErrors.Dispose() : Catch : End Try
                Try : oJ.Dispose() : Catch : End Try
                Return False
            End If

            nMem += 512
        Loop

        If oErrors IsNot Nothing Then
            Try : oErrors.Dispose() : Catch : End Try
            oErrors = Nothing
        End If
        If oJ IsNot Nothing Then
            Try : oJ.Dispose() : Catch : End Try
            oJ = Nothing
        End If
        Return True

    End Function

End Class

''' <summary>
''' Thin wrapper over WordListBuilder that turns exceptions from OpenIndex and GetNthWord into False
''' and an empty string.
''' </summary>
Public Class cWordListBuilder
    Implements IDisposable
    Private moWLB As WordListBuilder = New WordListBuilder()

    Public Function OpenIndex(sIndex As String) As Boolean
        Try
            OpenIndex = moWLB.OpenIndex(sIndex)
        Catch ex As Exception
            OpenIndex = False
        End Try
    End Function
    ''' <summary>
    ''' Passes zeros for the two trailing arguments. The matches are then read through WordCount and
    ''' GetNthWord.
    ''' </summary>
    Public Sub ListMatchingWords(sToMatch As String, nLimit As Integer)
        moWLB.ListMatchingWords(sToMatch, nLimit, 0, 0)
    End Sub

    Public Function WordCount() As Integer
        WordCount = moWLB.Count
    End Function

    Function GetNthWord(nWordNumber As Integer) As String
        Try
            GetNthWord = moWLB.GetNthWord(nWordNumber)
        Catch ex As Exception
            GetNthWord = ""
        End Try
    End Function

    Private disposedValue As Boolean
    ''' <summary>
    ''' Standard dispose pattern: the engine object is released only on an explicit Dispose, and
    ''' disposedValue makes repeated calls do nothing.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not disposedValue Then
            If disposing Then
                If moWLB IsNot Nothing Then
                    Try : moWLB.Dispose() : Catch : End Try
                    moWLB = Nothing
                End If
            End If

        End If
        disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
End Class
