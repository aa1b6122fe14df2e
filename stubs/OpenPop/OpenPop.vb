' Stand-in for OpenPop.NET, which no registry serves: the POP3 client and message members that
' DaldemexCRON's receive module calls, handing on to MailKit and MimeKit. Message numbers are
' 1-based here, as in OpenPop; MailKit counts from 0.
Namespace OpenPop.Pop3
    Public Class Pop3Client
        Implements IDisposable
        Private ReadOnly client As New MailKit.Net.Pop3.Pop3Client

        Public Sub Connect(ByVal hostname As String, ByVal port As Integer, ByVal useSsl As Boolean)
            client.Connect(hostname, port, useSsl)
        End Sub

        Public Sub Authenticate(ByVal username As String, ByVal password As String)
            client.Authenticate(username, password)
        End Sub

        Public Function GetMessageCount() As Integer
            Return client.GetMessageCount()
        End Function

        Public Function GetMessage(ByVal messageNumber As Integer, ByVal progress As Object) As OpenPop.Mime.Message
            Return New OpenPop.Mime.Message(client.GetMessage(messageNumber - 1))
        End Function

        Public Sub DeleteMessage(ByVal messageNumber As Integer)
            client.DeleteMessage(messageNumber - 1)
        End Sub

        ''' <summary>Ends the session with QUIT, so that the server carries out the deletions.</summary>
        Public Sub Disconnect()
            client.Disconnect(True)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            client.Dispose()
        End Sub
    End Class
End Namespace

Namespace OpenPop.Mime
    Public Class Message
        Private ReadOnly mime As MimeKit.MimeMessage

        Friend Sub New(ByVal mime As MimeKit.MimeMessage)
            Me.mime = mime
        End Sub

        Public ReadOnly Property Headers As MessageHeader
            Get
                Return New MessageHeader(mime)
            End Get
        End Property

        Public Function ToMailMessage() As System.Net.Mail.MailMessage
            Dim mail As New System.Net.Mail.MailMessage()
            mail.Body = mime.TextBody
            Return mail
        End Function
    End Class

    Public Class MessageHeader
        Public ReadOnly Property From As RfcMailAddress

        Friend Sub New(ByVal mime As MimeKit.MimeMessage)
            From = New RfcMailAddress(mime.Headers(MimeKit.HeaderId.From), If(mime.From.Mailboxes.Select(Function(m) m.Address).FirstOrDefault(), ""))
        End Sub
    End Class

    Public Class RfcMailAddress
        Public ReadOnly Property Raw As String
        ''' <summary>The address alone, "" when the header names none.</summary>
        Public ReadOnly Property Address As String

        Friend Sub New(ByVal raw As String, ByVal address As String)
            Me.Raw = raw
            Me.Address = address
        End Sub
    End Class
End Namespace
