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
            Return File.GetCreationTimeUtc(sPath)
        End Function

        Public Shared Sub FileSetCreationTimeUtc(sPath As String, dTime As DateTime)
            File.SetCreationTimeUtc(sPath, dTime)
        End Sub

        Public Shared Function FileGetLastAccessTimeUtc(sPath As String) As DateTime
            Return File.GetLastAccessTimeUtc(sPath)
        End Function

        Public Shared Sub FileSetLastAccessTimeUtc(sPath As String, dTime As DateTime)
            File.SetLastAccessTimeUtc(sPath, dTime)
        End Sub

        Public Shared Function FileGetLastWriteTimeUtc(sPath As String) As DateTime
            Return File.GetLastWriteTimeUtc(sPath)
        End Function

        Public Shared Sub FileSetLastWriteTimeUtc(sPath As String, dTime As DateTime)
            File.SetLastWriteTimeUtc(sPath, dTime)
        End Sub

    End Class

End Namespace
