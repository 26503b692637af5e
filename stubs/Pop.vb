' Stand-in for the Pop component of nsoftware.IPWorks, which no registry serves. Only the
' members POPClient calls, each handing the work on to MailKit's Pop3Client.
Imports MailKit.Net.Pop3
Imports MailKit.Security

Public Class PopHeaderEventArgs
    Inherits EventArgs
    Public Field As String
    Public Value As String
End Class

Public Class Pop
    Private client As New Pop3Client

    Public Event OnHeader(ByVal sender As Object, ByVal e As PopHeaderEventArgs)

    Public Property MailServer As String
    Public Property MailPort As Integer = 110
    Public Property User As String
    Public Property Password As String
    ' 1 is the first message.
    Public Property MessageNumber As Integer
    ' 0: Retrieve fetches the whole message; otherwise it fetches the headers alone.
    Public Property MaxLines As Integer
    Public Property MessageHeaders As String
    Public Property MessageText As String
    Public Property MessageSize As Integer

    Public ReadOnly Property MessageCount As Integer
        Get
            If client.IsAuthenticated Then Return client.Count
            Return 0
        End Get
    End Property

    Public Sub Connect()
        client.Connect(MailServer, MailPort, SecureSocketOptions.None)
        client.Authenticate(User, Password)
    End Sub

    Public Sub Disconnect()
        If client.IsConnected Then client.Disconnect(True)
    End Sub

    Public Sub Retrieve()
        Dim index As Integer = MessageNumber - 1
        Dim raw As New IO.MemoryStream
        Using stream As IO.Stream = client.GetStream(index, MaxLines <> 0)
            stream.CopyTo(raw)
        End Using
        Dim content As String = System.Text.Encoding.UTF8.GetString(raw.ToArray())
        Dim blank As Integer = content.IndexOf(vbCrLf & vbCrLf)
        If blank < 0 Then blank = content.Length
        raw.Position = 0
        For Each header As MimeKit.Header In MimeKit.HeaderList.Load(raw)
            RaiseEvent OnHeader(Me, New PopHeaderEventArgs With {.Field = header.Field, .Value = header.Value})
        Next
        MessageHeaders = content.Substring(0, blank)
        ' With MaxLines above 0 this stub fetches only the headers and leaves MessageText empty,
        ' unlike IPWorks, where Retrieve also returns up to MaxLines lines of the body.
        MessageText = If(MaxLines = 0, content.Substring(Math.Min(blank + 4, content.Length)), "")
        MessageSize = client.GetMessageSize(index)
    End Sub
End Class
