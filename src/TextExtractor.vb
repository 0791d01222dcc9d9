' Extracts plain text from the file named by InputFile. Outlook .msg files are parsed with the
' OutlookStorage Message reader, and every other extension goes to a dtSearch FileConverter.
' Callers set InputFile first, because its setter derives the lowercase extension that picks the
' branch, then call Execute and read OutputString, ErrorCount and Errors. For a message,
' GetMessageText builds a header block and appends the body. It then runs a new TextExtractor over
' each saved attachment and recurses into embedded messages, so their text and errors collect in
' the same fields.
Imports System.Net.Mail
Imports System.IO
Imports dtSearch.Engine
Imports iwantedue.OutlookStorage
Imports KHNetworkSecurity.NetworkSecurity
Imports System.Xml.Serialization
Public Class TextExtractor

    ''' <summary>
    ''' Lowercase extension after the last dot of InputFile, or empty. Execute handles the value
    ''' "msg" differently from every other value.
    ''' </summary>
    Private msType As String
    ''' <summary>
    ''' Count of failures from the last Execute, including failures added by attachment extractions
    ''' inside GetMessageText.
    ''' </summary>
    Private mlErrorCount As Long
    Private msErrors As String
    Private msInputFile As String
    Private msOutputString As String

    Public Property InputFile() As String
        Get
            Return msInputFile
        End Get
        Set(ByVal value As String)
            msInputFile = value
            Try
                ' Takes the text after the last dot, so "Report.Tar.GZ" gives "gz" and a name
                ' without a dot gives an empty type. A Nothing value throws here, and the catch
                ' also leaves the type empty.
                If value.LastIndexOf(".") > -1 Then
                    msType = value.Substring(value.LastIndexOf(".") + 1)
                Else
                    msType = ""
                End If
            Catch ex As Exception
                msType = ""
            End Try

            If String.IsNullOrEmpty(msType) Then msType = ""
            ' Lowercasing makes "MSG" and "msg" take the same branch in Execute.
            msType = msType.ToLower
        End Set
    End Property

    Public Property OutputString() As String
        Get
            Return msOutputString
        End Get
        Set(ByVal value As String)
            msOutputString = value
        End Set
    End Property

    Public Sub Execute()

        ' Any extension other than msg, including an empty one, goes through the converter and
        ' returns from inside this block.
        If msType <> "msg" Then
            Dim converter As New dtSearch.Engine.FileConverter
            converter.OutputFormat = dtSearch.Engine.OutputFormats.itAnsi
            converter.OutputToString = True
            converter.InputFile = msInputFile
            ' Output goes to a string in ANSI format rather than to a file, and the conversion is
            ' limited to five seconds.
            converter.TimeoutSeconds = 5

            converter.Execute()
            Try
                ' If reading the error collection throws, the count falls back to zero.
                mlErrorCount = converter.Errors.Count
            Catch ex As Exception
                mlErrorCount = 0
            End Try
            Dim lngErrorPos As Integer
            Try
                msErrors = ""
                For lngErrorPos = 0 To converter.Errors.Count - 1
                    If msErrors <> "" Then msErrors &= vbCrLf
                    msErrors &= converter.Errors.Code(lngErrorPos).ToString _
                        & " - " & converter.Errors.Message(lngErrorPos)
                Next
            Catch ex As Exception
                msErrors = ""
            End Try
            ' After a completed loop the counter equals the error count, so it is 0 only when
            ' there were no errors. With two errors it ends at 2 and the output is discarded. If
            ' the collection throws before the loop starts, the counter stays 0 and the text is
            ' kept.
            If lngErrorPos = 0 Then
                msOutputString = converter.OutputString
            Else
                msOutputString = ""
            End If
            converter.Dispose()
            converter = Nothing
            ' Forces a collection after the converter is released. The method exits here, so the
            ' message path below never runs for other files.
            GC.Collect()
            Exit Sub
        End If

        Dim oMsg As iwantedue.OutlookStorage.Message = Nothing
        Dim converted As Boolean = False
        Dim lngErrorCount As Integer = 0
        Dim strErrors As String = ""
        Dim strFile As String

        ' First of two identical read attempts. The message is copied to a temporary file, opened
        ' read-only and parsed from that stream, and the copy is then removed whichever step
        ' failed.
        Try
            'MSG test 1 of 2
            '-------------------------------
            Dim oStream As FileStream = Nothing
            ' GetTempFileName creates an empty file, so FileExists can be true even when the copy
            ' below failed. The parse then fails and the failure is recorded as an error.
            strFile = Path.GetTempFileName
            Try
                KHNetworkSecurity.NetworkSecurity.FileCopy(msInputFile, strFile, False, False)
            Catch ex As Exception
                'Try other method
            End Try
            If FileExists(strFile) Then
                Try
                    oStream = System.IO.File.OpenRead(strFile)
                Catch ex As Exception
                    'Try other method
                End Try
            End If

            If oStream IsNot Nothing Then
                Try
                    oMsg = New iwantedue.OutlookStorage.Message(oStream)
                Catch ex As Exception
                    'Try other method
                End Try
            End If

            ' The stream is closed before the temporary file is deleted, because an open handle
            ' would keep the file in use.
            If oStream IsNot Nothing Then
                Try
                    oStream.Close()
                Catch ex As Exception
                End Try
                Try
                    oStream.Dispose()
                Catch ex As Exception
                End Try
                oStream = Nothing
            End If

            Try
                If FileExists(strFile) Then
                    Try
                        FileSetAttributes(strFile, FileAttributes.Normal)
                    Catch ex As Exception
                    End Try
                    Try
                        DeleteFileHard(strFile)
                    Catch ex As Exception
                    End Try
                End If
            Catch ex As Exception
            End Try

            'A message that could not be read goes to the catch block like any other failure
            If oMsg Is Nothing Then Throw New IOException("The message could not be read: " & msInputFile)
            'Set this here in case exception thrown below and code jumps to catch block
            converted = True
        Catch ex As Exception

            '1 or more errors
            lngErrorCount += 1
            ' Errors from this attempt are recorded, but they are cleared later if the second
            ' attempt succeeds.
            If strErrors <> "" Then strErrors &= vbCrLf
            strErrors &= ex.ToString & ": " & ex.Message

            'Dereference if failed
            If oMsg IsNot Nothing Then
                Try
                    ' A partly built message is disposed so the second attempt starts from
                    ' Nothing.
                    oMsg.Dispose()
                Catch ex2 As Exception
                End Try
                oMsg = Nothing
            End If
        End Try

        ' The second attempt runs only when the first did not set converted. It repeats the same
        ' copy, open, parse and delete steps with a new temporary file.
        If converted = False Then

            Try

                'MSG test 2 of 2
                '-------------------------------
                Dim oStream As FileStream = Nothing
                strFile = Path.GetTempFileName
                Try
                    KHNetworkSecurity.NetworkSecurity.FileCopy(msInputFile, strFile, False, False)
                Catch ex As Exception
                    'Try other method
                End Try
                If FileExists(strFile) Then
                    Try
                        oStream = System.IO.File.OpenRead(strFile)
                    Catch ex As Exception
                        'Try other method
                    End Try
                End If

                If oStream IsNot Nothing Then
                    Try
                        oMsg = New iwantedue.OutlookStorage.Message(oStream)
                    Catch ex As Exception
                        'Try other method
                    End Try
                    Try
                        oStream.Close()
                    Catch ex As Exception
                    End Try
                    Try
                        oStream.Dispose()
                    Catch ex As Exception
                    End Try
                    oStream = Nothing
                End If

                Try
                    If FileExists(strFile) Then
                        Try
                            FileSetAttributes(strFile, FileAttributes.Normal)
                        Catch ex As Exception
                        End Try
                        Try
                            DeleteFileHard(strFile)
                        Catch ex As Exception
                        End Try
                    End If
                Catch ex As Exception
                End Try

                'A message that could not be read goes to the catch block like any other failure
                If oMsg Is Nothing Then Throw New IOException("The message could not be read: " & msInputFile)
                'Set this here in case exception thrown below and code jumps to catch block
                converted = True
            Catch ex As Exception

                '1 or more errors
                lngErrorCount += 1
                If strErrors <> "" Then strErrors &= vbCrLf
                strErrors &= ex.ToString & ": " & ex.Message

                'Dereference if failed
                If oMsg IsNot Nothing Then
                    Try
                        oMsg.Dispose()
                    Catch ex2 As Exception
                    End Try
                    oMsg = Nothing
                End If
            End Try
        End If

        If converted = True Then
            ' Success on either attempt wipes the errors logged by a failed first attempt, so one
            ' failure followed by a success reports zero errors.
            lngErrorCount = 0
            strErrors = ""
        End If
        mlErrorCount = lngErrorCount
        msErrors = strErrors
        ' Output stays empty unless a message was read and no errors remain.
        msOutputString = String.Empty
        If oMsg IsNot Nothing Then
            If lngErrorCount = 0 Then
                Try
                    msOutputString = GetMessageText(oMsg)
                Catch ex As Exception
                    ' A failure while building the text adds to the count. OutputString stays
                    ' empty because the assignment did not complete.
                    mlErrorCount += 1
                    If msErrors <> "" Then msErrors &= vbCrLf
                    msErrors &= ex.ToString & ": " & ex.Message
                End Try
            End If
            Try
                ' The message is disposed whether or not text extraction ran.
                oMsg.Dispose()
            Catch ex As Exception
            End Try
        End If
        oMsg = Nothing
        GC.Collect()
    End Sub

    Public ReadOnly Property ErrorCount() As Integer
        Get
            Try
                ' CInt throws on a Long outside Integer range, and the catch then reports zero.
                Return CInt(mlErrorCount)
            Catch ex As Exception
                Return 0
            End Try
        End Get
    End Property

    Public ReadOnly Property Errors() As String
        Get
            Return msErrors
        End Get
    End Property

    Private Function GetMessageText(ByVal oMsg As iwantedue.OutlookStorage.Message) As String
        Dim strText As String
        Dim strText_Part As String
        Dim x As Integer

        ' The header uses FromAddressNOLDAP and falls back to From when that is empty. Nothing
        ' becomes an empty string in either case.
        Dim strValue As String = oMsg.FromAddressNOLDAP
        If String.IsNullOrEmpty(strValue) Then strValue = ""
        If strValue = "" Then strValue = oMsg.From
        If String.IsNullOrEmpty(strValue) Then strValue = ""
        strText = "From: " & strValue & vbCrLf

        ' Each non-empty recipient is appended with a trailing comma and space. Recipients with
        ' neither an address nor a display name are skipped and not counted.
        strText &= "To:  "

        Dim lngRecipientCount As Integer = 0
        For Each oRecipient As iwantedue.OutlookStorage.Recipient In oMsg.Recipients
            strValue = oRecipient.EmailNOLDAP

            If String.IsNullOrEmpty(strValue) Then strValue = ""
            If strValue = "" Then strValue = oRecipient.DisplayName
            If String.IsNullOrEmpty(strValue) Then strValue = ""
            If strValue <> "" Then
                strText &= strValue & ", "
                lngRecipientCount += 1
            End If
        Next
        ' Removes the final ", " only when something was added. For two recipients "a, b, "
        ' becomes "a, b", while zero recipients leave "To:  " unchanged.
        If lngRecipientCount > 0 Then strText = strText.Substring(0, strText.Length - 2)
        strText &= vbCrLf

        strValue = ""
        Try
            ' A failure reading the time leaves the Sent line with an empty value instead of
            ' aborting the header.
            strValue = oMsg.ReceivedOrSentTime.ToString("dd MMM yyyy HH:mm:ss")
        Catch ex As Exception
        End Try
        If String.IsNullOrEmpty(strValue) Then strValue = ""
        strText &= "Sent: " & strValue

        strText &= vbCrLf

        strValue = ""
        Try
            strValue = oMsg.Subject
        Catch ex As Exception
        End Try
        ' The subject is written on its own line without a label.
        strText &= strValue

        strText &= vbCrLf

        strText &= oMsg.BodyText

        For x = 0 To oMsg.Attachments.Count - 1
            strValue = oMsg.Attachments.Item(x).Filename
            If String.IsNullOrEmpty(strValue) Then strValue = ""
            Dim strExt As String
            ' The extension is taken from the last dot and lowercased, as in the InputFile setter.
            If strValue.LastIndexOf(".") >= 0 Then
                strExt = strValue.Substring(strValue.LastIndexOf(".") + 1).ToLower
            Else
                strExt = ""
            End If

            'Skip binary image objects
            Select Case strExt
                ' Images, audio, video, archives and files with no extension are skipped without
                ' being saved or counted as errors.
                Case "gif", "jpg", "jpeg", "tif", "tiff", "bmp", "png", "", "zip", "rar", "wav", "mp3", "wmv", "mp2", "mp4", "avi"
                    Continue For
                Case Else
                    'Do nothing
            End Select

            ' The name is prefixed with a new Guid so that attachments with the same file name do
            ' not overwrite each other in the temp folder. No separator is placed between the Guid
            ' and the name.
            strValue = System.IO.Path.GetTempPath & Guid.NewGuid().ToString & System.IO.Path.GetFileName(strValue)
            Dim oFileStream As System.IO.FileStream = System.IO.File.Open(strValue, System.IO.FileMode.Create, System.IO.FileAccess.Write)
            oFileStream.Write(oMsg.Attachments.Item(x).Data, 0, oMsg.Attachments.Item(x).Data.Length)
            oFileStream.Close()
            oFileStream.Dispose()

            ' A separate extractor handles each attachment. An attached .msg goes back through the
            ' message path of Execute, and other types go through the converter.
            Dim oExtractor As New TextExtractor
            oExtractor.InputFile = strValue
            oExtractor.Execute()
            Try
                ' The temporary copy of the attachment is removed before its results are checked.
                DeleteFileHard(strValue)
            Catch ex As Exception
            End Try

            'Detect and return error if extraction failed
            If oExtractor.ErrorCount > 0 Then
                mlErrorCount += oExtractor.ErrorCount
                If msErrors <> "" Then msErrors &= vbCrLf
                msErrors &= oExtractor.Errors
            End If
            ' When called from Execute, mlErrorCount is zero on entry. The first attachment with
            ' errors therefore stops the loop and its text is not appended. Embedded messages
            ' below are still processed.
            If mlErrorCount > 0 Then Exit For

            ' A blank line separates each extracted part from the text before it.
            If strText <> "" Then strText &= vbCrLf & vbCrLf
            strText &= oExtractor.OutputString
        Next

        ' Embedded messages reuse this function directly, so their headers, bodies and attachments
        ' are appended in the same layout. Errors from their attachments add to the same fields.
        For x = 0 To oMsg.Messages.Count - 1

            'Nested messages are extracted recursively
            strText_Part = GetMessageText(oMsg.Messages.Item(x))

            If strText <> "" Then strText &= vbCrLf & vbCrLf
            strText &= strText_Part
        Next
        Return strText
    End Function

End Class

'   End of class TextExtractor
