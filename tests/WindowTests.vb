Imports System.IO

''' <summary>
''' Each test drives the form through its controls and menu items, then checks visibility, control
''' state or the settings files written on exit.
''' </summary>
Public Class WindowTests
    Inherits FormTest

    <Fact>
    Public Sub TrayHidesTheWindowAndItsMenuWorks()
        Start()
        form.CheckBox5.Checked = True
        Assert.False(form.Visible)
        Assert.True(form.NotifyIcon1.Visible)
        Dim menu = form.NotifyIcon1.ContextMenu.MenuItems
        ' Item 1 is a separator, so Activate and Deactivate sit at indexes 2 and 3.
        Assert.Equal({"Restore", "-", "Activate", "Deactivate"}, menu.Cast(Of MenuItem).Select(Function(item) item.Text))
        menu(2).PerformClick()
        Assert.True(form.CheckBox1.Checked)
        ' The tray text follows CheckBox1, and only its leading status text is compared.
        Assert.StartsWith("Status: Activ ", form.NotifyIcon1.Text)
        menu(3).PerformClick()
        Assert.False(form.CheckBox1.Checked)
        Assert.StartsWith("Status: Inactive", form.NotifyIcon1.Text)
        ' Restore must also untick CheckBox5 and hide the tray icon, not just show the window.
        menu(0).PerformClick()
        Assert.True(form.Visible)
        Assert.False(form.CheckBox5.Checked)
        Assert.False(form.NotifyIcon1.Visible)
    End Sub

    <Fact>
    Public Sub Button5HidesAndShowsTheMessageList()
        Start()
        ' GroupBox4 is checked only after switching to the second tab (index 1).
        form.TabControl1.SelectedIndex = 1
        Assert.True(form.GroupBox4.Visible)
        form.Button5.PerformClick()
        Assert.False(form.GroupBox4.Visible)
        form.Button5.PerformClick()
        Assert.True(form.GroupBox4.Visible)
    End Sub

    <Fact>
    Public Sub AboutShowsForm2EveryTime()
        Start()
        Assert.Equal("About POP Client", CloseDialog(Sub() form.MenuItem5.PerformClick()))
        ' The second click shows the About dialog can open again once the first is closed.
        Assert.Equal("About POP Client", CloseDialog(Sub() form.MenuItem5.PerformClick()))
    End Sub

    <Fact>
    Public Sub ExitClosesAndSavesTheSettings()
        WriteAccount()
        Start()
        form.NumericUpDown1.Value = 45
        form.MenuItem3.PerformClick()
        Assert.True(form.IsDisposed)
        ' Lines are read by zero-based index, so index 4 is the fifth line, and the text "secret"
        ' must appear nowhere in the file.
        Assert.Equal("Test", File.ReadAllLines(SettingsFile("EmRedServers.ini"))(4))
        Assert.DoesNotContain("secret", File.ReadAllText(SettingsFile("EmRedServers.ini")))
        ' The value 45 set above is expected as the fifth line of EmRed.ini.
        Assert.Equal("45", File.ReadAllLines(SettingsFile("EmRed.ini"))(4))
        Assert.Equal("Test", File.ReadAllLines(SettingsFile("EmRedFilters.ini"))(0))
    End Sub
End Class
