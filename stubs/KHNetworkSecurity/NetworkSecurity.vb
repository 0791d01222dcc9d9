' Replacement for the maker's file-access library (namespace KHNetworkSecurity), which no
' registry serves. It holds only the shared members that KHDTSearch calls, each done with plain
' System.IO and nothing more.
Imports System.IO
Imports System.Text

Namespace KHNetworkSecurity

    Public Class NetworkSecurity

        Public Shared Function FileExists(sPath As String) As Boolean
            Return File.Exists(sPath)
        End Function

        ''' <summary>
        ''' bFailIfExists works as in the system's own file copy: False overwrites the destination.
        ''' The fourth flag, False at every caller, is accepted and changes nothing.
        ''' </summary>
        Public Shared Sub FileCopy(sSource As String, sDestination As String, bFailIfExists As Boolean, bFlag As Boolean)
            File.Copy(sSource, sDestination, Not bFailIfExists)
        End Sub

        Public Shared Sub FileSetAttributes(sPath As String, eAttributes As FileAttributes)
            File.SetAttributes(sPath, eAttributes)
        End Sub

        ''' <summary>
        ''' Deletes the file even when it is read-only.
        ''' </summary>
        Public Shared Sub DeleteFileHard(sPath As String)
            File.SetAttributes(sPath, FileAttributes.Normal)
            File.Delete(sPath)
        End Sub

        Public Shared Function FileReadAllText(sPath As String) As String
            Return File.ReadAllText(sPath)
        End Function

        Public Shared Function FileReadAllText(sPath As String, oEncoding As Encoding) As String
            Return File.ReadAllText(sPath, oEncoding)
        End Function

        Public Shared Sub FileWriteAllText(sPath As String, sText As String)
            File.WriteAllText(sPath, sText)
        End Sub

        Public Shared Sub FileWriteAllText(sPath As String, sText As String, oEncoding As Encoding)
            File.WriteAllText(sPath, sText, oEncoding)
        End Sub

        Public Shared Sub FileAppendAllText(sPath As String, sText As String)
            File.AppendAllText(sPath, sText)
        End Sub

        Public Shared Function FileGetCreationTimeUtc(sPath As String) As DateTime
            Return ToMicroseconds(File.GetCreationTimeUtc(sPath))
        End Function

        Public Shared Sub FileSetCreationTimeUtc(sPath As String, dTime As DateTime)
            File.SetCreationTimeUtc(sPath, dTime)
        End Sub

        Public Shared Function FileGetLastAccessTimeUtc(sPath As String) As DateTime
            Return ToMicroseconds(File.GetLastAccessTimeUtc(sPath))
        End Function

        Public Shared Sub FileSetLastAccessTimeUtc(sPath As String, dTime As DateTime)
            File.SetLastAccessTimeUtc(sPath, dTime)
        End Sub

        Public Shared Function FileGetLastWriteTimeUtc(sPath As String) As DateTime
            Return ToMicroseconds(File.GetLastWriteTimeUtc(sPath))
        End Function

        Public Shared Sub FileSetLastWriteTimeUtc(sPath As String, dTime As DateTime)
            File.SetLastWriteTimeUtc(sPath, dTime)
        End Sub

        ''' <summary>
        ''' Mono sets file times to the microsecond only, so the times read are cut to the same:
        ''' a time that is read, set on another file and read there again stays equal.
        ''' </summary>
        Private Shared Function ToMicroseconds(dTime As DateTime) As DateTime
            Return New DateTime(dTime.Ticks - dTime.Ticks Mod 10, dTime.Kind)
        End Function

    End Class

End Namespace
