' Stand-in for the Smtp component of nsoftware.IPWorks, which no registry serves. Only the
' members POPClient calls, each handing the work on to MailKit's SmtpClient.
Imports MailKit.Net.Smtp
Imports MailKit.Security
Imports MimeKit

Public Class Smtp
    Private client As SmtpClient

    Public Property MailServer As String
    Public Property MailPort As Integer = 25
    ' Seconds.
    Public Property Timeout As Integer = 60
    Public Property From As String
    Public Property SendTo As String
    Public Property Subject As String
    Public Property MessageText As String
    Public Property OtherHeaders As String
    Public Property User As String
    Public Property Password As String
    ' A SOCKS5 proxy, used when FirewallHost is set.
    Public Property FirewallHost As String
    Public Property FirewallPort As Integer = 1080

    ' Sends one message whose header lines are OtherHeaders with From, To and Subject set from
    ' the properties, and whose body is MessageText. Every failure throws.
    Public Sub Send()
        Dim head As String = ""
        If OtherHeaders <> "" Then head = OtherHeaders.TrimEnd(ControlChars.Cr, ControlChars.Lf) & vbCrLf
        Dim message As MimeMessage = MimeMessage.Load(New System.IO.MemoryStream(System.Text.Encoding.UTF8.GetBytes(head & vbCrLf & MessageText)))
        message.Headers.Replace(HeaderId.From, From)
        message.Headers.Replace(HeaderId.To, SendTo)
        message.Subject = Subject
        Disconnect()
        client = New SmtpClient With {.Timeout = Timeout * 1000}
        If FirewallHost <> "" Then client.ProxyClient = New MailKit.Net.Proxy.Socks5Client(FirewallHost, FirewallPort)
        client.Connect(MailServer, MailPort, SecureSocketOptions.None)
        If User <> "" Then client.Authenticate(User, Password)
        client.Send(message, MailboxAddress.Parse(From), {MailboxAddress.Parse(SendTo)})
    End Sub

    Public Sub Disconnect()
        If client IsNot Nothing AndAlso client.IsConnected Then client.Disconnect(True)
    End Sub
End Class
