' Replacement for the commercial full-text search engine (namespace dtSearch.Engine), which no
' registry serves. It holds only the members that KHDTSearch calls, and does their work for real:
' an index is a file on disk (Index.vb), searches read it, and FileConverter converts documents.
' What only tunes the real engine is accepted and changes nothing.
Imports System.IO

Namespace dtSearch.Engine

    ''' <summary>
    ''' The callers pass numbers; the value changes nothing here.
    ''' </summary>
    Public Enum DebugLogFlags
        None = 0
    End Enum

    Public Class Server
        Private Shared msLogFile As String
        Private Shared ReadOnly moLogLock As New Object

        ''' <summary>
        ''' Remembers the log file; every job that runs after this appends a line to it.
        ''' </summary>
        Public Shared Sub SetDebugLogging(sLogFile As String, eFlags As DebugLogFlags)
            msLogFile = sLogFile
        End Sub

        Friend Shared Sub Log(sLine As String)
            If String.IsNullOrEmpty(msLogFile) Then Return
            SyncLock moLogLock
                Try
                    File.AppendAllText(msLogFile, DateTime.Now.ToString("s") & " " & sLine & Environment.NewLine)
                Catch
                End Try
            End SyncLock
        End Sub
    End Class

    ''' <summary>
    ''' The errors of one run of a job: a code and a message each.
    ''' </summary>
    Public Class JobErrorInfo
        Implements IDisposable

        Friend Const NoIndex As Integer = 1
        Friend Const CannotRead As Integer = 2
        Friend Const Cancelled As Integer = 10
        Friend Const NotInIndex As Integer = 16
        Friend Const SearchLimitReached As Integer = 120

        Private ReadOnly maCodes As New List(Of Integer)
        Private ReadOnly maMessages As New List(Of String)

        Public ReadOnly Property Count As Integer
            Get
                Return maCodes.Count
            End Get
        End Property

        Public Function Code(nError As Integer) As Integer
            Return maCodes(nError)
        End Function

        Public Function Message(nError As Integer) As String
            Return maMessages(nError)
        End Function

        Friend Sub Add(nCode As Integer, sMessage As String)
            maCodes.Add(nCode)
            maMessages.Add(sMessage)
        End Sub

        Friend Sub Clear()
            maCodes.Clear()
            maMessages.Clear()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    ''' <summary>
    ''' The documents to index: GetNextDoc fills the properties with the next one.
    ''' </summary>
    Public MustInherit Class DataSource
        Public Property DocName As String
        Public Property DocDisplayName As String
        Public Property DocText As String
        ''' <summary>
        ''' Tab-separated: name, value, name, value.
        ''' </summary>
        Public Property DocFields As String
        ''' <summary>
        ''' True: the text is read from the file named DocName, not from DocText.
        ''' </summary>
        Public Property DocIsFile As Boolean
        Public Property DocCreatedDate As DateTime
        Public Property DocModifiedDate As DateTime

        Public MustOverride Function GetNextDoc() As Boolean
        Public MustOverride Function Rewind() As Boolean
    End Class

End Namespace
