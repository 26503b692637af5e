Partial Public Class PopClient
    Inherits System.Windows.Forms.Form

    Private components As System.ComponentModel.IContainer
    Friend WithEvents MainMenu1 As System.Windows.Forms.MainMenu
    Friend WithEvents MenuItem1 As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem3 As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem6 As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem4 As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem5 As System.Windows.Forms.MenuItem
    Friend WithEvents TabPage1 As System.Windows.Forms.TabPage
    Friend WithEvents TabPage2 As System.Windows.Forms.TabPage
    Friend WithEvents TabPage3 As System.Windows.Forms.TabPage
    Friend WithEvents TabPage4 As System.Windows.Forms.TabPage
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents GroupBox3 As System.Windows.Forms.GroupBox
    Friend WithEvents GroupBox4 As System.Windows.Forms.GroupBox
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents Button2 As System.Windows.Forms.Button
    Friend WithEvents Button4 As System.Windows.Forms.Button
    Friend WithEvents Button5 As System.Windows.Forms.Button
    Friend WithEvents Button6 As System.Windows.Forms.Button
    Friend WithEvents cmdDelete As System.Windows.Forms.Button
    Friend WithEvents cmdCancel As System.Windows.Forms.Button

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then components.Dispose()
        MyBase.Dispose(disposing)
    End Sub

    Private Sub InitializeComponent()
        Dim y As Integer
        Me.components = New System.ComponentModel.Container
        Me.Pop1 = New nsoftware.IPWorks.Pop
        Me.Smtp1 = New nsoftware.IPWorks.Smtp
        Me.MainMenu1 = New MainMenu
        Me.MenuItem1 = New MenuItem("&File")
        Me.MenuItem2 = New MenuItem("&Save")
        Me.MenuItem3 = New MenuItem("E&xit")
        Me.MenuItem6 = New MenuItem("&Help")
        Me.MenuItem4 = New MenuItem("&Help")
        Me.MenuItem5 = New MenuItem("&About")
        Me.TabControl1 = New TabControl
        Me.TabPage1 = New TabPage("Accounts")
        Me.TabPage2 = New TabPage("Log")
        Me.TabPage3 = New TabPage("Filters")
        Me.TabPage4 = New TabPage("Options")
        Me.GroupBox1 = New GroupBox
        Me.GroupBox3 = New GroupBox
        Me.GroupBox4 = New GroupBox
        Me.TextBox1 = New TextBox
        Me.TextBox2 = New TextBox
        Me.TextBox3 = New TextBox
        Me.TextBox4 = New TextBox
        Me.TextBox5 = New TextBox
        Me.TextBox6 = New TextBox
        Me.TextBox7 = New TextBox
        Me.TextBox8 = New TextBox
        Me.TextBox9 = New TextBox
        Me.TextBox10 = New TextBox
        Me.TextBox11 = New TextBox
        Me.TextBox12 = New TextBox
        Me.TextBox13 = New TextBox
        Me.TextBox14 = New TextBox
        Me.TextBox15 = New TextBox
        Me.TextBox16 = New TextBox
        Me.TextBox17 = New TextBox
        Me.txtMessage = New TextBox
        Me.Button1 = New Button
        Me.Button2 = New Button
        Me.Button3 = New Button
        Me.Button4 = New Button
        Me.Button5 = New Button
        Me.Button6 = New Button
        Me.cmdDelete = New Button
        Me.cmdCancel = New Button
        Me.CheckBox1 = New CheckBox
        Me.CheckBox2 = New CheckBox
        Me.CheckBox3 = New CheckBox
        Me.CheckBox4 = New CheckBox
        Me.CheckBox5 = New CheckBox
        Me.CheckedListBox1 = New CheckedListBox
        Me.ComboBox1 = New ComboBox
        Me.ComboBox2 = New ComboBox
        Me.lvwMessages = New ListView
        Me.NumericUpDown1 = New NumericUpDown
        Me.DateTimePicker1 = New DateTimePicker
        Me.DateTimePicker2 = New DateTimePicker
        Me.DateTimePicker3 = New DateTimePicker
        Me.DateTimePicker4 = New DateTimePicker
        Me.NotifyIcon1 = New NotifyIcon(Me.components)

        Me.MenuItem1.MenuItems.AddRange(New MenuItem() {Me.MenuItem2, Me.MenuItem3})
        Me.MenuItem6.MenuItems.AddRange(New MenuItem() {Me.MenuItem4, Me.MenuItem5})
        Me.MainMenu1.MenuItems.AddRange(New MenuItem() {Me.MenuItem1, Me.MenuItem6})

        'Accounts page: one label and box a row, in the order Button1_Click reads them
        y = 20
        For Each box As Object In New Object() {"POP server", TextBox1, "POP port", TextBox6, "User ID", TextBox3, "Password", TextBox4, _
                "Account name", TextBox5, "Forward to", TextBox8, "Sender address", TextBox10, "SMTP server", TextBox2, "SMTP port", TextBox7, _
                "SMTP user (optional)", TextBox11, "SMTP password (optional)", TextBox12, "Firewall host (optional)", TextBox13, "Firewall port (optional)", TextBox14}
            If TypeOf box Is String Then
                Me.GroupBox1.Controls.Add(New Label With {.Text = box, .Location = New Point(8, y + 3), .Size = New Size(150, 20)})
            Else
                box.Location = New Point(160, y)
                box.Size = New Size(160, 20)
                Me.GroupBox1.Controls.Add(box)
                y = y + 25
            End If
        Next
        Me.TextBox4.PasswordChar = "*"c
        Me.TextBox12.PasswordChar = "*"c
        Me.TextBox6.Text = "110"
        Me.TextBox7.Text = "25"
        With Me.Button1
            .Text = "Add Server"
            .Location = New Point(160, y + 5)
            .Size = New Size(90, 25)
        End With
        With Me.Button2
            .Text = "Cancel Edit"
            .Location = New Point(255, y + 5)
            .Size = New Size(85, 25)
        End With
        Me.GroupBox1.Controls.AddRange(New Control() {Me.Button1, Me.Button2})
        With Me.GroupBox1
            .Text = "Server settings"
            .Location = New Point(8, 8)
            .Size = New Size(350, y + 45)
        End With
        With Me.CheckedListBox1
            .Location = New Point(370, 14)
            .Size = New Size(230, 290)
        End With
        With Me.Button3
            .Text = "Edit"
            .Location = New Point(370, 315)
        End With
        With Me.cmdDelete
            .Text = "Delete"
            .Location = New Point(455, 315)
        End With
        Me.TabPage1.Controls.AddRange(New Control() {Me.GroupBox1, Me.CheckedListBox1, Me.Button3, Me.cmdDelete})

        'Log page: the log, the buttons, and the message list
        With Me.TextBox9
            .Multiline = True
            .ReadOnly = True
            .ScrollBars = ScrollBars.Vertical
            .Location = New Point(8, 8)
            .Size = New Size(592, 150)
        End With
        With Me.Button6
            .Text = "Test Connection"
            .Location = New Point(8, 164)
            .Size = New Size(120, 25)
        End With
        With Me.Button5
            .Text = "Show/Hide Messages"
            .Location = New Point(134, 164)
            .Size = New Size(140, 25)
        End With
        With Me.cmdCancel
            .Text = "Cancel"
            .Location = New Point(280, 164)
            .Size = New Size(80, 25)
        End With
        With Me.lvwMessages
            .View = View.Details
            .FullRowSelect = True
            .Location = New Point(8, 18)
            .Size = New Size(576, 110)
            .Columns.Add("#", 30)
            .Columns.Add("From", 170)
            .Columns.Add("Subject", 200)
            .Columns.Add("Date", 110)
            .Columns.Add("Size", 60)
        End With
        With Me.txtMessage
            .Multiline = True
            .ScrollBars = ScrollBars.Vertical
            .Location = New Point(8, 134)
            .Size = New Size(576, 60)
        End With
        With Me.GroupBox4
            .Text = "Messages"
            .Location = New Point(8, 194)
            .Size = New Size(592, 202)
            .Controls.AddRange(New Control() {Me.lvwMessages, Me.txtMessage})
        End With
        Me.TabPage2.Controls.AddRange(New Control() {Me.TextBox9, Me.Button6, Me.Button5, Me.cmdCancel, Me.GroupBox4})

        'Filters page
        Me.TabPage3.Controls.Add(New Label With {.Text = "Account", .Location = New Point(8, 15), .Size = New Size(100, 20)})
        Me.TabPage3.Controls.Add(New Label With {.Text = "Forward when", .Location = New Point(8, 43), .Size = New Size(100, 20)})
        Me.TabPage3.Controls.Add(New Label With {.Text = "Criteria", .Location = New Point(8, 71), .Size = New Size(100, 20)})
        With Me.ComboBox2
            .DropDownStyle = ComboBoxStyle.DropDownList
            .Location = New Point(110, 12)
            .Size = New Size(220, 21)
        End With
        With Me.ComboBox1
            .DropDownStyle = ComboBoxStyle.DropDownList
            .Location = New Point(110, 40)
            .Size = New Size(220, 21)
            .Items.AddRange(New Object() {"No Restriction", "email is from", "email is not from", "subject is", "subject is not", _
                "subject contains", "subject does not contain", "size is less than bytes", "size if more than bytes"})
        End With
        With Me.TextBox16
            .Location = New Point(110, 68)
            .Size = New Size(220, 20)
        End With
        With Me.Button4
            .Text = "Set Filter"
            .Location = New Point(110, 96)
        End With
        With Me.TextBox17
            .Multiline = True
            .ReadOnly = True
            .ScrollBars = ScrollBars.Vertical
            .Location = New Point(8, 130)
            .Size = New Size(592, 200)
        End With
        Me.TabPage3.Controls.AddRange(New Control() {Me.ComboBox2, Me.ComboBox1, Me.TextBox16, Me.Button4, Me.TextBox17})

        Me.NumericUpDown1.Minimum = 5
        Me.NumericUpDown1.Maximum = 120
        Me.DateTimePicker3.ShowUpDown = True
        Me.DateTimePicker4.ShowUpDown = True
        'Options page: each check box starts a row, and what follows it stands to its right
        y = -10
        For Each box As Object In New Object() {CheckBox1, NumericUpDown1, "minutes", CheckBox2, DateTimePicker3, "and", DateTimePicker4, _
                CheckBox3, DateTimePicker1, "to", DateTimePicker2, CheckBox4, TextBox15, CheckBox5}
            If TypeOf box Is CheckBox Then
                y = y + 30
                box.Location = New Point(8, y)
                box.Size = New Size(190, 20)
            ElseIf TypeOf box Is String Then
                box = New Label With {.Text = box, .Location = New Point(Me.GroupBox3.Controls(Me.GroupBox3.Controls.Count - 1).Right + 5, y + 3), .Size = New Size(50, 20)}
            Else
                box.Location = New Point(Me.GroupBox3.Controls(Me.GroupBox3.Controls.Count - 1).Right + 5, y)
                box.Size = New Size(If(TypeOf box Is DateTimePicker, 150, 60), 20)
            End If
            Me.GroupBox3.Controls.Add(box)
        Next
        Me.CheckBox1.Text = "Check mail every"
        Me.CheckBox2.Text = "Only between (time)"
        Me.CheckBox3.Text = "Only from (date)"
        Me.CheckBox4.Text = "Send a summary, subject"
        Me.CheckBox5.Text = "Hide in the system tray"
        Me.TextBox15.Width = 300
        Me.TextBox15.Enabled = False
        With Me.GroupBox3
            .Text = "Options"
            .Location = New Point(8, 8)
            .Size = New Size(592, y + 40)
        End With
        Me.TabPage4.Controls.Add(Me.GroupBox3)

        Me.TabControl1.TabPages.AddRange(New TabPage() {Me.TabPage1, Me.TabPage2, Me.TabPage3, Me.TabPage4})
        Me.TabControl1.Dock = DockStyle.Fill
        Me.NotifyIcon1.Icon = Me.Icon
        Me.NotifyIcon1.Text = "POP Client"

        Me.ClientSize = New Size(620, 430)
        Me.Menu = Me.MainMenu1
        Me.Controls.Add(Me.TabControl1)
        Me.Text = "POP Client"
    End Sub

End Class
