' Replacement for the Outlook .msg reader that KHDTSearch was written against (namespace
' iwantedue.OutlookStorage), which no registry serves. It is a thin layer over the served package
' MsgReader, with only the members that KHDTSearch calls.
Imports System.IO
Imports Storage = MsgReader.Outlook.Storage

Namespace iwantedue.OutlookStorage

    Public Class Message
        Implements IDisposable

        Private moMsg As Storage.Message

        Public ReadOnly Attachments As New List(Of Attachment)
        Public ReadOnly Messages As New List(Of Message)
        Public ReadOnly Recipients As New List(Of Recipient)

        ''' <summary>
        ''' The message is read from a copy in memory, because the callers close the stream and
        ''' delete its file before they read the message.
        ''' </summary>
        Public Sub New(oStream As Stream)
            Me.New(New Storage.Message(CopyOf(oStream), FileAccess.Read, False))
        End Sub

        Private Shared Function CopyOf(oStream As Stream) As MemoryStream
            Dim oCopy As New MemoryStream()
            oStream.CopyTo(oCopy)
            oCopy.Position = 0
            Return oCopy
        End Function

        Private Sub New(oMsg As Storage.Message)
            moMsg = oMsg
            For Each oRecipient As Storage.Recipient In oMsg.Recipients
                Recipients.Add(New Recipient(oRecipient.DisplayName, oRecipient.Email))
            Next
            ' MsgReader lists attached files and attached messages together.
            For Each oItem As Object In oMsg.Attachments
                If TypeOf oItem Is Storage.Message Then
                    Messages.Add(New Message(DirectCast(oItem, Storage.Message)))
                Else
                    Dim oAttachment As Storage.Attachment = DirectCast(oItem, Storage.Attachment)
                    Attachments.Add(New Attachment(oAttachment.FileName, oAttachment.Data))
                End If
            Next
        End Sub

        Public ReadOnly Property Subject As String
            Get
                Return If(moMsg.Subject, "")
            End Get
        End Property

        ''' <summary>
        ''' The sender's display name.
        ''' </summary>
        Public ReadOnly Property From As String
            Get
                If moMsg.Sender Is Nothing Then Return ""
                Return If(moMsg.Sender.DisplayName, "")
            End Get
        End Property

        ''' <summary>
        ''' The sender's SMTP address, "" when there is none.
        ''' </summary>
        Public ReadOnly Property FromAddressNOLDAP As String
            Get
                If moMsg.Sender Is Nothing Then Return ""
                Return SmtpOnly(moMsg.Sender.Email)
            End Get
        End Property

        ''' <summary>
        ''' The sent time, else the received time; with neither it throws.
        ''' </summary>
        Public ReadOnly Property ReceivedOrSentTime As Date
            Get
                Dim oTime As DateTimeOffset? = If(moMsg.SentOn, moMsg.ReceivedOn)
                If Not oTime.HasValue Then Throw New InvalidOperationException("The message has no sent or received time.")
                Return oTime.Value.LocalDateTime
            End Get
        End Property

        Public ReadOnly Property BodyHTML As String
            Get
                Return If(moMsg.BodyHtml, "")
            End Get
        End Property

        Public ReadOnly Property BodyRTF As String
            Get
                Return If(moMsg.BodyRtf, "")
            End Get
        End Property

        Public ReadOnly Property BodyText As String
            Get
                Return If(moMsg.BodyText, "")
            End Get
        End Property

        Friend Shared Function SmtpOnly(sAddress As String) As String
            If String.IsNullOrEmpty(sAddress) OrElse Not sAddress.Contains("@") Then Return ""
            Return sAddress
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            For Each oMessage As Message In Messages
                oMessage.Dispose()
            Next
            If moMsg IsNot Nothing Then moMsg.Dispose()
            moMsg = Nothing
        End Sub

    End Class

    Public Class Recipient
        Public ReadOnly DisplayName As String
        ''' <summary>
        ''' The recipient's SMTP address, "" when there is none.
        ''' </summary>
        Public ReadOnly EmailNOLDAP As String

        Friend Sub New(sDisplayName As String, sEmail As String)
            DisplayName = If(sDisplayName, "")
            EmailNOLDAP = Message.SmtpOnly(sEmail)
        End Sub
    End Class

    Public Class Attachment
        Public ReadOnly Filename As String
        Public ReadOnly Data As Byte()

        Friend Sub New(sFilename As String, abData As Byte())
            Filename = If(sFilename, "")
            Data = If(abData, New Byte() {})
        End Sub
    End Class

End Namespace
