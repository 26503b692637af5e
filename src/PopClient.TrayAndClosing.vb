' Handles this mail-forwarding form's server test, per-server filter setup, system tray mode and
' shutdown saving. The arrays myServer, myFilters and mailCounter hold one slot per server, and
' the same index is used across CheckedListBox1, ComboBox2 and the arrays. Button6 walks the
' servers and connects with Pop1, listing the message sizes it finds. Button4 edits myFilters. The
' tray menu toggles CheckBox1. Closing writes the server records, form settings and filters to
' three text files beside the executable, in a fixed line order.
Imports System.Resources
Imports system.IO
Imports system.Threading
Imports system.Security.Cryptography
Imports nsoftware.IPWorks

Partial Public Class PopClient
    Inherits System.Windows.Forms.Form

    Public form2 As New Form2
    Friend WithEvents Button3 As System.Windows.Forms.Button
    Friend WithEvents ComboBox1 As System.Windows.Forms.ComboBox
    Friend WithEvents CheckBox5 As System.Windows.Forms.CheckBox
    Friend WithEvents NotifyIcon1 As System.Windows.Forms.NotifyIcon
    Friend WithEvents TextBox16 As System.Windows.Forms.TextBox

    ''' <summary>
    ''' Tests each listed server in turn and logs the result of each to TextBox9. bCancel is checked
    ''' before each server.
    ''' </summary>
    Private Sub Button6_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button6.Click
        Dim intCount As Integer
        Dim intMsg As Integer
        For intCount = 0 To Me.CheckedListBox1.Items.Count - 1
            If bCancel = True Then Exit For
            'connects to the server retrieved from collection.
            Me.Pop1.Disconnect()
            Try
                Me.Pop1.MailPort = myServer(intCount).popport
                Me.Pop1.MailServer = myServer(intCount).popServer
                Me.Pop1.User = myServer(intCount).userid
                Me.Pop1.Password = myServer(intCount).password
                ' Lets the form repaint and handle a Cancel click before the connect call blocks.
                Application.DoEvents()
                Cursor.Current = Cursors.AppStarting
                Me.Pop1.Connect()
                Cursor.Current = Cursors.Arrow
            Catch
                ' A server that fails to connect is logged and skipped. The rest are still tried.
                TextBox9.AppendText(myServer(intCount).name & " Error: " & Err.Number & " " & Err.Description & vbCrLf)
                'goes to the next server
                Continue For
            End Try
            'clear entries from the listbox and sets cursor to inform user that process is starting.

            Cursor.Current = Cursors.AppStarting
            Me.lvwMessages.Enabled = False
            ' The list is cleared for every server, so after the loop it shows only the last
            ' server that connected.
            Me.lvwMessages.Items.Clear()

            Dim intMax As Short = Me.Pop1.MessageCount

            ' for each entry add 3 blank fields
            Try
                ' Limits each Retrieve to a single line, so the loop only needs to gather
                ' MessageSize for each message.
                Me.Pop1.MaxLines = 1
                For intMsg = 1 To Me.Pop1.MessageCount
                    Application.DoEvents()
                    ' Each row has the message number, three empty columns and then the size. For
                    ' example, message 3 of 5000 bytes gives "3", "", "", "", "5000".
                    Me.lvwMessages.Items.Add(intMsg.ToString)
                    Me.lvwMessages.Items(intMsg - 1).SubItems.Add("")
                    Me.lvwMessages.Items(intMsg - 1).SubItems.Add("")
                    Me.lvwMessages.Items(intMsg - 1).SubItems.Add("")
                    Me.Pop1.MessageNumber = intMsg
                    Me.Pop1.Retrieve()
                    Me.lvwMessages.Items(intMsg - 1).SubItems.Add(CStr(Me.Pop1.MessageSize))

                Next
                TextBox9.AppendText("Connection to " + myServer(intCount).name + " OK. Emails on server: " + CStr(Me.Pop1.MessageCount) + vbCrLf)
            Catch
                TextBox9.AppendText(myServer(intCount).name & "- Error: " & Err.Number & " " & Err.Description & vbCrLf)
            End Try
            Me.lvwMessages.Enabled = True
            Cursor.Current = Cursors.Arrow

            txtMessage.Text = ""
        Next

        TextBox9.AppendText("Test Completed" & vbCrLf & vbCrLf)
        Me.Pop1.Disconnect()
    End Sub

    Private Sub Button4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button4.Click
        Dim i As Short
        ' Saves the filter chosen in ComboBox1 for the server selected in ComboBox2. Then it
        ' rewrites the summary in TextBox17 for every server.
        Dim intFilterIndex As Short = Me.ComboBox1.SelectedIndex
        Dim intServer As Short = Me.ComboBox2.SelectedIndex
        If intServer = -1 Then Exit Sub
        If intFilterIndex = -1 Then GoTo nx
        ' Criteria text is required unless the filter is "No Restriction".
        If (Me.TextBox16.Text = "" And Me.ComboBox1.Items(intFilterIndex) <> "No Restriction") Then
            MsgBox("You must enter your filter criteria", MsgBoxStyle.OKOnly + MsgBoxStyle.Information, "Missing Information")
            Exit Sub
        End If

        ' The filter slot index is the ComboBox2 position of the server.
        myFilters(intServer).server = Me.ComboBox2.Items(intServer)
        myFilters(intServer).filter = Me.ComboBox1.Items(intFilterIndex)
        myFilters(intServer).userOption = Me.TextBox16.Text
        'displays the new filter info 
        Me.TextBox17.Text = ""
        For i = 0 To Me.ComboBox2.Items.Count - 1
            ' A slot whose filter was never set (empty) reads the same as "No Restriction".
            ' Otherwise the line is built from the parts, for example "Home forwards email when
            ' Subject contains invoice".
            If myFilters(i).filter = "" Or myFilters(i).filter = "No Restriction" Then
                Me.TextBox17.AppendText(myFilters(i).server + " forwards with no restriction" + vbCrLf)
            Else
                Me.TextBox17.AppendText(myFilters(i).server + " forwards email when " + myFilters(i).filter + " " + myFilters(i).userOption + vbCrLf)
            End If

        Next
nx:
    End Sub


    Private Sub MenuItem4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem4.Click
        ' Opens the help file by its relative name.
        Help.ShowHelp(Me, "emred.chm")
    End Sub


    ' System tray loading
    Private Sub CheckBox5_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckBox5.CheckedChanged
        ' Only the checked state acts. Unchecking, as restore does, does nothing here.
        If Me.CheckBox5.CheckState = CheckState.Checked Then
            Dim myMenu(3) As MenuItem
            myMenu(0) = New MenuItem("Restore", New System.EventHandler(AddressOf Me.restore))
            myMenu(0).DefaultItem = True
            ' A "-" caption makes this item a separator line.
            myMenu(1) = New MenuItem("-")
            myMenu(2) = New MenuItem("Activate", New System.EventHandler(AddressOf Me.setActiv))
            myMenu(3) = New MenuItem("Deactivate", New System.EventHandler(AddressOf Me.setInactive))

            Dim myContextMenu As New ContextMenu(myMenu)
            Me.NotifyIcon1.ContextMenu = myContextMenu
            Me.NotifyIcon1.Visible = True
            Me.ShowInTaskbar = False
            ' The tray tooltip reflects CheckBox1, the active/inactive switch that the tray menu's
            ' Activate and Deactivate items set.
            If Me.CheckBox1.Checked = True Then
                Me.NotifyIcon1.Text = "Status: Activ - Right Click for the menu"
            Else
                Me.NotifyIcon1.Text = "Status: Inactiv - Right Click for the menu"

            End If

            ' The form disappears from the taskbar and screen, and the tray icon becomes the only
            ' way back.
            Me.Hide()
        End If
    End Sub
    ''' <summary>
    ''' The tray's Deactivate item unchecks CheckBox1 and updates the tooltip to match.
    ''' </summary>
    Private Sub setInactive(ByVal sender As Object, ByVal e As EventArgs)

        Me.CheckBox1.Checked = False
        Me.NotifyIcon1.Text = "Status: Inactive - Right Click for the menu"
    End Sub
    ''' <summary>
    ''' The tray's Activate item checks CheckBox1 and updates the tooltip to match.
    ''' </summary>
    Private Sub setActiv(ByVal sender As Object, ByVal e As EventArgs)

        Me.CheckBox1.Checked = True
        Me.NotifyIcon1.Text = "Status: Activ - Right Click for the menu"
    End Sub
    ''' <summary>
    ''' Undoes tray mode: it hides the icon, clears CheckBox5 and shows the form in the taskbar
    ''' again.
    ''' </summary>
    Private Sub restore(ByVal sender As Object, ByVal e As EventArgs)

        Me.NotifyIcon1.Visible = False

        Me.CheckBox5.Checked = False
        Me.ShowInTaskbar = True
        Me.Show()
    End Sub

    ' Stops Button6_Click and cmdConnect before their next server.
    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        bCancel = True
    End Sub

    Private Sub NotifyIcon1_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles NotifyIcon1.Click

    End Sub


    ''' <summary>
    ''' Persists all state as plain lines in EmRedServers.ini, EmRed.ini and EmRedFilters.ini in the
    ''' startup folder, overwriting earlier files.
    ''' </summary>
    Private Sub PopClient_Closing(ByVal sender As System.Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        Dim appdir As String = Application.StartupPath
        Dim fs As New StreamWriter(appdir & "\EmRedServers.ini")
        ' Removes the tray icon as the form closes.
        Me.NotifyIcon1.Dispose()
        Dim i As Short
        ' Copies the list box check marks into myServer, so the saved checked flag matches what
        ' the user sees.
        For i = 0 To Me.CheckedListBox1.Items.Count - 1

            If Me.CheckedListBox1.GetItemCheckState(i) = System.Windows.Forms.CheckState.Checked Then
                myServer(i).checked = True
            Else
                myServer(i).checked = False

            End If
        Next
        For i = 0 To Me.CheckedListBox1.Items.Count - 1

            ' Each server is written as 14 lines in this exact order. Anything reading the file
            ' must use the same order.
            fs.WriteLine(myServer(i).popServer)
            fs.WriteLine(myServer(i).smtpServer)
            fs.WriteLine(myServer(i).userID)
            ' Passwords are passed through ProtectPassword instead of being written as typed.
            fs.WriteLine(ProtectPassword(myServer(i).passWord))
            fs.WriteLine(myServer(i).name)
            fs.WriteLine(myServer(i).popPort)
            fs.WriteLine(myServer(i).smtpPort)
            fs.WriteLine(myServer(i).destination)
            fs.WriteLine(myServer(i).checked)
            fs.WriteLine(myServer(i).senderaddress)
            ' Empty optional fields are written as the literal NULL, which tells them apart from a
            ' value.
            If myServer(i).smtpID = "" Then
                fs.WriteLine("NULL")
            Else
                fs.WriteLine(myServer(i).smtpid)
            End If
            If myServer(i).smtpPassWord = "" Then
                fs.WriteLine("NULL")
            Else
                fs.WriteLine(ProtectPassword(myServer(i).smtpPassWord))
            End If
            If myServer(i).fireWallHost = "" Then
                fs.WriteLine("NULL")
            Else
                fs.WriteLine(myServer(i).fireWallHost)
            End If
            If myServer(i).fireWallPort = "" Then
                fs.WriteLine("NULL")
            Else
                fs.WriteLine(myServer(i).fireWallPort)
            End If
        Next

        fs.Flush()
        fs.Close()

        Dim fsConfig As New StreamWriter(appdir & "\EmRed.ini")

        ' Saves the check boxes, the number box and the four pickers in a fixed order of nine
        ' lines.
        fsConfig.WriteLine(Me.CheckBox1.CheckState)
        fsConfig.WriteLine(Me.CheckBox2.CheckState)
        fsConfig.WriteLine(Me.CheckBox3.CheckState)
        fsConfig.WriteLine(Me.CheckBox4.CheckState)
        fsConfig.WriteLine(Me.NumericUpDown1.Value)
        fsConfig.WriteLine(Me.DateTimePicker1.Value)
        fsConfig.WriteLine(Me.DateTimePicker2.Value)
        fsConfig.WriteLine(Me.DateTimePicker3.Value)
        fsConfig.WriteLine(Me.DateTimePicker4.Value)
        fsConfig.Flush()
        fsConfig.Close()

        Dim fsFilter As StreamWriter = New StreamWriter(appdir & "\EmRedFilters.ini")

        ' Filters are written as three lines per server, using the same indexes as the server
        ' records.
        For i = 0 To Me.CheckedListBox1.Items.Count - 1
            fsFilter.WriteLine(myFilters(i).server)
            fsFilter.WriteLine(myFilters(i).filter)
            fsFilter.WriteLine(myFilters(i).userOption)
        Next
        fsFilter.Flush()
        fsFilter.Close()
    End Sub

    Private Sub GroupBox1_Enter(ByVal sender As Object, ByVal e As System.EventArgs) Handles GroupBox1.Enter

    End Sub

    Private Sub CheckedListBox1_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles CheckedListBox1.DoubleClick
        ' A double-click on a server acts as a click on Button3.
        Me.Button3.PerformClick()

    End Sub

    Private Sub MenuItem5_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem5.Click
        ' Opens form2 as a modal dialog. The same instance is reused on every call.
        Me.form2.ShowDialog()
    End Sub

#Region "Declarations"
    ''' <summary>
    ''' Each array has ten slots (indexes 0 to 9). Its elements are Nothing until they are assigned.
    ''' </summary>
    Public myServer(9) As ServerList
    Public myFilters(9) As filters
    ''' <summary>
    ''' Holds one integer per server slot.
    ''' </summary>
    Public mailCounter(9) As Integer
    ' Elapsed runs on the form's thread, since OnTimedEvent writes to the controls.
    Public aTimer As New System.Timers.Timer With {.SynchronizingObject = Me}
    Public bCancel As Boolean
    Public bSendSummary As Boolean
    Public bSendError As Boolean
    Public bFilterPassed As Boolean
    Public selectedIndex As Integer
    ''' <summary>
    ''' Holds one server's POP and SMTP settings. The string fields are saved in the order written
    ''' by PopClient_Closing.
    ''' </summary>
    Class ServerList
        Public popServer As String
        Public smtpServer As String
        Public userID As String
        Public passWord As String
        Public name As String
        Public popPort As String 'pop port
        Public smtpPort As String
        Public destination As String
        Public messageCount As Short
        Public checked As Boolean
        Public senderAddress As String
        Public smtpID As String
        Public smtpPassWord As String
        Public fireWallHost As String
        Public fireWallPort As String

    End Class
    ''' <summary>
    ''' Holds one server's forwarding rule: the server name, the filter text from ComboBox1 and the
    ''' criteria text the user typed.
    ''' </summary>
    Class filters
        Public server As String
        Public filter As String
        Public userOption As String
    End Class

#End Region

End Class
