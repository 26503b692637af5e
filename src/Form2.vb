' The About box that MenuItem5 shows.
Public Class Form2
    Inherits System.Windows.Forms.Form

    Friend WithEvents Label1 As New Label With {.Text = "POP Client" & vbCrLf & "Fetches mail from a POP3 account and forwards it through SMTP.", .Location = New Point(12, 12), .Size = New Size(270, 60)}
    ''' <summary>
    ''' DialogResult OK makes a click close the form when shown modally and hand OK back to the
    ''' caller.
    ''' </summary>
    Friend WithEvents Button1 As New Button With {.Text = "OK", .DialogResult = DialogResult.OK, .Location = New Point(207, 80)}

    Public Sub New()
        Me.Text = "About POP Client"
        ' With the default 75-pixel button width, both controls end at x 282, leaving a 12-pixel
        ' margin in 294.
        Me.ClientSize = New Size(294, 115)
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        ' Pressing Enter clicks Button1, so it also closes the dialog.
        Me.AcceptButton = Button1
        Me.Controls.Add(Label1)
        Me.Controls.Add(Button1)
    End Sub
End Class
