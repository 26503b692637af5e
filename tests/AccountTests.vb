Imports System.IO

Public Class AccountTests
    Inherits FormTest

    ''' <summary>
    ''' The boxes fill the fields in the order they are written to EmRedServers.ini, as
    ''' AddListsAndSavesTheAccount checks. TextBox9 is skipped because PopClient appends its log
    ''' there, and the SMTP login and firewall fields are left empty.
    ''' </summary>
    Private Sub FillBoxes()
        form.TextBox1.Text = "pop.example.org"
        form.TextBox2.Text = "smtp.example.org"
        form.TextBox3.Text = "alice"
        form.TextBox4.Text = "secret"
        form.TextBox5.Text = "Work"
        form.TextBox6.Text = "110"
        form.TextBox7.Text = "25"
        form.TextBox8.Text = "bob@example.org"
        form.TextBox10.Text = "alice@example.org"
    End Sub

    <Fact>
    Public Sub StartLoadsTheAccount()
        ' The ninth line of WriteAccount's file is True, so the one account is expected to come
        ' back ticked and to be the only server offered in ComboBox2.
        WriteAccount()
        Start()
        Assert.Equal({"Test"}, form.CheckedListBox1.Items.Cast(Of String))
        Assert.True(form.CheckedListBox1.GetItemChecked(0))
        Assert.Equal({"Test"}, form.ComboBox2.Items.Cast(Of String))
    End Sub

    <Fact>
    Public Sub AddListsAndSavesTheAccount()
        Start()
        FillBoxes()
        form.Button1.PerformClick()
        Assert.Equal({"Work"}, form.CheckedListBox1.Items.Cast(Of String))
        Assert.True(form.CheckedListBox1.GetItemChecked(0))
        Assert.Equal({"Work"}, form.ComboBox2.Items.Cast(Of String))
        Assert.Contains("Work forwards with no restriction", form.TextBox17.Text)
        Dim lines As String() = File.ReadAllLines(SettingsFile("EmRedServers.ini"))
        ' The password line goes through ProtectPassword, so it must differ from the typed text.
        ' The next check reuses lines(3), so only the other thirteen lines are compared exactly.
        Assert.NotEqual("secret", lines(3))
        ' These are fourteen lines in the order PopClient_Closing writes. The four empty SMTP
        ' login and firewall fields appear as NULL.
        Assert.Equal({"pop.example.org", "smtp.example.org", "alice", lines(3), "Work", "110", "25", "bob@example.org", "True",
            "alice@example.org", "NULL", "NULL", "NULL", "NULL"}, lines)
        Assert.Equal(9, File.ReadAllLines(SettingsFile("EmRed.ini")).Length)
        Assert.Equal("Work", File.ReadAllLines(SettingsFile("EmRedFilters.ini"))(0))
    End Sub

    <Fact>
    Public Sub AddRefusesAnEmptyRequiredBox()
        Start()
        FillBoxes()
        form.TextBox3.Text = ""
        ' TextBox3 holds the user ID. Leaving it empty is expected to open a box titled Error and
        ' add nothing.
        Assert.Equal("Error", CloseDialog(Sub() form.Button1.PerformClick()))
        Assert.Empty(form.CheckedListBox1.Items)
    End Sub

    <Fact>
    Public Sub AddRefusesASecondAccount()
        WriteAccount()
        Start()
        FillBoxes()
        ' WriteAccount already supplies one account, so a second Add is expected to be refused
        ' with a Limit Reached box.
        Assert.Equal("Limit Reached", CloseDialog(Sub() form.Button1.PerformClick()))
        Assert.Equal({"Test"}, form.CheckedListBox1.Items.Cast(Of String))
    End Sub

    <Fact>
    Public Sub EditRenamesTheAccountAndCancelLeavesIt()
        WriteAccount()
        Start()
        form.CheckedListBox1.SelectedIndex = 0
        form.Button3.PerformClick()
        Assert.Equal("Test", form.TextBox5.Text)
        ' 10110 is the POP port from WriteAccount, so Button3 is expected to load the selected
        ' account into the boxes.
        Assert.Equal("10110", form.TextBox6.Text)
        Assert.Equal("Save Changes", form.Button1.Text)
        form.TextBox5.Text = "Home"
        form.TextBox6.Text = "995"
        form.Button1.PerformClick()
        Assert.Equal({"Home"}, form.CheckedListBox1.Items.Cast(Of String))
        Assert.Equal({"Home"}, form.ComboBox2.Items.Cast(Of String))
        Assert.Contains("Home forwards", form.TextBox17.Text)
        Assert.Equal("", form.TextBox5.Text)
        Assert.Equal("Add Server", form.Button1.Text)

        ' Editing again shows the saved port. Button2 then drops the edit, so the name typed here
        ' is not kept and Button1 returns to adding.
        form.CheckedListBox1.SelectedIndex = 0
        form.Button3.PerformClick()
        Assert.Equal("995", form.TextBox6.Text)
        form.TextBox5.Text = "Other"
        form.Button2.PerformClick()
        Assert.Equal("Add Server", form.Button1.Text)
        Assert.Equal({"Home"}, form.CheckedListBox1.Items.Cast(Of String))
    End Sub

    <Fact>
    Public Sub DeleteEmptiesTheListsAndTheFile()
        WriteAccount()
        Start()
        form.CheckedListBox1.SelectedIndex = 0
        form.cmdDelete.PerformClick()
        Assert.Empty(form.CheckedListBox1.Items)
        Assert.Empty(form.ComboBox2.Items)
        ' With the only account gone, the file is rewritten with no lines at all.
        Assert.Equal("", File.ReadAllText(SettingsFile("EmRedServers.ini")))
    End Sub

    <Fact>
    Public Sub SaveAndReloadKeepEverySetting()
        ' A fixed whole-minute time is used because the closing handler writes each picker with
        ' WriteLine, whose text keeps no fraction of a second. A value from Now would not compare
        ' equal after reload.
        Dim time As New DateTime(2026, 12, 16, 22, 15, 0)
        WriteAccount()
        Start()
        form.CheckedListBox1.SetItemChecked(0, False)
        form.TabControl1.SelectedIndex = 2
        form.ComboBox2.SelectedIndex = 0
        form.ComboBox1.SelectedItem = "subject contains"
        form.TextBox16.Text = "report"
        form.Button4.PerformClick()
        form.CheckBox2.Checked = True
        form.CheckBox3.Checked = True
        form.CheckBox4.Checked = True
        form.NumericUpDown1.Value = 30
        form.DateTimePicker1.Value = time.AddDays(-3)
        form.DateTimePicker2.Value = time.AddDays(3)
        form.DateTimePicker3.Value = time
        form.DateTimePicker4.Value = time.AddHours(8)
        ' This is set directly so the closing handler writes it through ProtectPassword instead of
        ' NULL.
        form.myServer(0).smtpPassWord = "relay"
        form.MenuItem2.PerformClick()
        form.Dispose()
        Assert.DoesNotContain("secret", File.ReadAllText(SettingsFile("EmRedServers.ini")))
        Assert.DoesNotContain("relay", File.ReadAllText(SettingsFile("EmRedServers.ini")))

        Start()
        Assert.Equal({"Test"}, form.CheckedListBox1.Items.Cast(Of String))
        ' The tick removed at the start was copied into myServer by the closing handler before it
        ' wrote the file.
        Assert.False(form.CheckedListBox1.GetItemChecked(0))
        Assert.Equal("Test forwards email when subject contains report" & vbCrLf, form.TextBox17.Text)
        Assert.True(form.CheckBox2.Checked And form.CheckBox3.Checked And form.CheckBox4.Checked)
        Assert.False(form.CheckBox1.Checked)
        Assert.Equal(30D, form.NumericUpDown1.Value)
        Assert.Equal(time.AddDays(-3), form.DateTimePicker1.Value)
        Assert.Equal(time.AddDays(3), form.DateTimePicker2.Value)
        Assert.Equal(time, form.DateTimePicker3.Value)
        Assert.Equal(time.AddHours(8), form.DateTimePicker4.Value)
        ' These were written as NULL and are expected back as empty text.
        Assert.Equal("", form.myServer(0).smtpID)
        Assert.Equal("", form.myServer(0).fireWallPort)
        Assert.Equal("secret", form.myServer(0).passWord)
        Assert.Equal("relay", form.myServer(0).smtpPassWord)
    End Sub
End Class
