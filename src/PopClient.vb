' Saves and restores the settings of a POP mail forwarding form in three text files beside the
' executable: a server list, general options and filters. On load, the form allocates fixed server
' and filter slots and reads each file that exists. It then fills the combo box and checked list
' from server names, applies the options to the checkboxes, date pickers and timer, and writes a
' summary of the filters into a text box. The save menu item writes the same three files back in
' the exact line order the load handler expects, so the two handlers must change together.
' Passwords pass through a DPAPI helper pair when written and read.
Imports nsoftware.IPWorks
Imports System.IO


Partial Public Class PopClient
    Inherits System.Windows.Forms.Form

    Friend WithEvents CheckedListBox1 As System.Windows.Forms.CheckedListBox
    Friend WithEvents TextBox9 As System.Windows.Forms.TextBox
    Friend WithEvents Pop1 As nsoftware.IPWorks.Pop
    Friend WithEvents CheckBox4 As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBox3 As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBox2 As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBox1 As System.Windows.Forms.CheckBox
    Friend WithEvents NumericUpDown1 As System.Windows.Forms.NumericUpDown
    Friend WithEvents DateTimePicker4 As System.Windows.Forms.DateTimePicker
    Friend WithEvents DateTimePicker3 As System.Windows.Forms.DateTimePicker
    Friend WithEvents DateTimePicker2 As System.Windows.Forms.DateTimePicker
    Friend WithEvents DateTimePicker1 As System.Windows.Forms.DateTimePicker
    Friend WithEvents TextBox15 As System.Windows.Forms.TextBox
    Friend WithEvents ComboBox2 As System.Windows.Forms.ComboBox
    Friend WithEvents TextBox17 As System.Windows.Forms.TextBox

    ''' <summary>
    ''' Rewrites all three settings files from the current form state. Each StreamWriter is opened
    ''' without append, so earlier contents are replaced.
    ''' </summary>
    Private Sub MenuItem2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem2.Click
        Dim swriter As New System.IO.StreamWriter(Application.StartupPath & "\EmRedServers.ini")
        Dim settingsWriter As System.IO.StreamWriter
        Dim filtersWriter As System.IO.StreamWriter
        Dim I As Short

        ' Copies each list item's tick into its server entry first, so the value written below is
        ' the one shown on screen, not the one loaded.
        For I = 0 To CheckedListBox1.Items.Count - 1
            If CheckedListBox1.GetItemCheckState(I) = CheckState.Checked Then
                myServer(I).checked = True
            Else
                myServer(I).checked = False
            End If
        Next

        For I = 0 To CheckedListBox1.Items.Count - 1
            swriter.WriteLine(myServer(I).popServer)
            swriter.WriteLine(myServer(I).smtpServer)
            swriter.WriteLine(myServer(I).userID)
            swriter.WriteLine(ProtectPassword(myServer(I).passWord))
            swriter.WriteLine(myServer(I).name)
            swriter.WriteLine(myServer(I).popPort)
            swriter.WriteLine(myServer(I).smtpPort)
            swriter.WriteLine(myServer(I).destination)
            swriter.WriteLine(myServer(I).checked)
            swriter.WriteLine(myServer(I).senderaddress)
            ' Empty optional fields are written as the marker NULL so every record keeps its 14
            ' lines; load turns the marker back into an empty string.
            If myServer(I).smtpID = "" Then
                swriter.WriteLine("NULL")
            Else
                swriter.WriteLine(myServer(I).smtpid)
            End If
            If myServer(I).smtpPassWord = "" Then
                swriter.WriteLine("NULL")
            Else
                swriter.WriteLine(ProtectPassword(myServer(I).smtpPassWord))
            End If
            If myServer(I).fireWallHost = "" Then
                swriter.WriteLine("NULL")
            Else
                swriter.WriteLine(myServer(I).fireWallHost)
            End If
            If myServer(I).fireWallPort = "" Then
                swriter.WriteLine("NULL")
            Else
                swriter.WriteLine(myServer(I).fireWallPort)
            End If

        Next

        swriter.Flush()
        swriter.Close()

        settingsWriter = New System.IO.StreamWriter(Application.StartupPath & "\EmRed.ini")

        ' CheckState is written as its integer value (0 unchecked, 1 checked, 2 indeterminate) and
        ' read back with CInt.
        settingsWriter.WriteLine(CheckBox1.CheckState) 'global enabled
        settingsWriter.WriteLine(CheckBox2.CheckState) 'timer enabled
        settingsWriter.WriteLine(CheckBox3.CheckState) 'date enabled
        settingsWriter.WriteLine(CheckBox4.CheckState) 'email enabled
        settingsWriter.WriteLine(NumericUpDown1.Value) 'timer delay
        ' Dates are written as text in the current culture's default format and parsed back with
        ' CDate, so the file reads back correctly under the same regional settings.
        settingsWriter.WriteLine(Me.DateTimePicker1.Value) 'short date
        settingsWriter.WriteLine(Me.DateTimePicker2.Value) 'short date
        settingsWriter.WriteLine(Me.DateTimePicker3.Value) 'time
        settingsWriter.WriteLine(Me.DateTimePicker4.Value) 'time
        settingsWriter.Flush()
        settingsWriter.Close()


        filtersWriter = New System.IO.StreamWriter(Application.StartupPath & "\EmRedFilters.ini")
        ' Writes three lines per list item: server name, filter and user option.
        For I = 0 To CheckedListBox1.Items.Count - 1
            filtersWriter.WriteLine(myFilters(I).server)
            filtersWriter.WriteLine(myFilters(I).filter)
            filtersWriter.WriteLine(myFilters(I).useroption)
        Next
        filtersWriter.Flush()
        filtersWriter.Close()
    End Sub

    Private Sub PopClient_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim sreader As System.IO.StreamReader
        Dim tic As Short
        Dim I As Short
        Dim tempString(13) As String
        Dim templine As String
        Dim a As New System.DateTime
        Dim filtersReader As System.IO.StreamReader
        Dim settingsReader As System.IO.StreamReader
        I = 0
        ' GetProcessesByName includes this process, so a UBound above 0 means another process with
        ' the same name is running; for two copies the array has length 2 and UBound 1.
        If UBound(System.Diagnostics.Process.GetProcessesByName(System.Diagnostics.Process.GetCurrentProcess.ProcessName)) > 0 Then
            MsgBox("Only one instance of this program allowed", MsgBoxStyle.Critical, "Error")
            Me.Close()
        End If

        TextBox9.Text = TextBox9.Text + "Note: Make sure any email programs (Outlook, Eudora, etc) are turned off while this programs is active." & vbCrLf & vbCrLf
        ' Ten server slots and ten filter slots (indices 0 to 9) are allocated up front, and
        ' loading fills them from index 0.
        myServer(0) = New POPClient.ServerList
        myServer(1) = New POPClient.ServerList
        myServer(2) = New POPClient.ServerList
        myServer(3) = New POPClient.ServerList
        myServer(4) = New POPClient.ServerList
        myServer(5) = New POPClient.ServerList
        myServer(6) = New POPClient.ServerList
        myServer(7) = New POPClient.ServerList
        myServer(8) = New POPClient.ServerList
        myServer(9) = New POPClient.ServerList

        myFilters(0) = New POPClient.filters
        myFilters(1) = New POPClient.filters
        myFilters(2) = New POPClient.filters
        myFilters(3) = New POPClient.filters
        myFilters(4) = New POPClient.filters
        myFilters(5) = New POPClient.filters
        myFilters(6) = New POPClient.filters
        myFilters(7) = New POPClient.filters
        myFilters(8) = New POPClient.filters
        myFilters(9) = New POPClient.filters


        ' Pickers 1 and 2 show only a date and pickers 3 and 4 only a 24-hour time, but the full
        ' DateTime value is what gets saved.
        DateTimePicker1.CustomFormat = "MMMM dd, yyyy"
        DateTimePicker1.Format = DateTimePickerFormat.Custom
        DateTimePicker2.CustomFormat = "MMMM dd, yyyy"
        DateTimePicker2.Format = DateTimePickerFormat.Custom
        DateTimePicker3.CustomFormat = "HH:mm"
        DateTimePicker3.Format = DateTimePickerFormat.Custom
        DateTimePicker4.CustomFormat = "HH:mm"
        DateTimePicker4.Format = DateTimePickerFormat.Custom

        If Not System.IO.File.Exists(Application.StartupPath & "\EmRedServers.ini") Then

        Else
            sreader = New StreamReader(Application.StartupPath & "\EmRedServers.ini")
            ' Reads records of 14 lines. When Peek returns -1 at end of file the outer loop ends
            ' at once, even partway through a record, so an incomplete last record is never copied
            ' into myServer.
            Do While True
                For tic = 0 To 13
                    If sreader.Peek() <> -1 Then
                        tempString(tic) = sreader.ReadLine
                    Else
                        Exit Do
                    End If
                    If tempString(tic) = "NULL" Then
                        tempString(tic) = ""
                    End If
                Next tic

                With myServer(I)
                    .popServer = tempString(0)
                    .smtpServer = tempString(1)
                    .userID = tempString(2)
                    .passWord = UnprotectPassword(tempString(3))
                    .name = tempString(4)
                    .popPort = tempString(5)
                    .smtpPort = tempString(6)
                    .destination = tempString(7)
                    ' Holds the "True"/"False" text written on save. It is converted to Boolean
                    ' on this assignment.
                    .checked = tempString(8)
                    .senderaddress = tempString(9)
                    .smtpID = tempString(10)
                    .smtpPassWord = UnprotectPassword(tempString(11))
                    .fireWallHost = tempString(12)
                    .fireWallPort = tempString(13)

                    If .smtpid = "NULL" Then .smtpid = ""
                    If .smtpPassword = "NULL" Then .smtpPassword = ""
                    If .firewallHost = "NULL" Then .firewallHost = ""
                    If .firewallport = "NULL" Then .firewallport = ""
                End With



                ' Reading stops once the record in slot 1 has been stored, whatever remains in the
                ' file.
                If I = 1 Then Exit Do
                I = I + 1
            Loop


            sreader.Close()
            ' Adds names to the combo box and the checked list in slot order, so list index tic
            ' matches myServer(tic), which SetItemChecked also relies on.
            For tic = 0 To I - 1

                ComboBox2.Items.Add(myServer(tic).name)
                myFilters(tic).server = myServer(tic).name
                CheckedListBox1.Items.Add(myServer(tic).name)
                CheckedListBox1.SetItemChecked(tic, myServer(tic).checked)
            Next

        End If

        ' The timer handler is attached before the settings are read, whether or not the settings
        ' file exists.
        AddHandler aTimer.Elapsed, AddressOf OnTimedEvent
        If Not System.IO.File.Exists(Application.StartupPath & "\EmRed.ini") Then
            'do nothing
        Else

            settingsReader = New StreamReader(Application.StartupPath & "\EmRed.ini")
            templine = settingsReader.ReadLine()
            CheckBox1.CheckState = CInt(templine)
            templine = settingsReader.ReadLine()
            CheckBox2.CheckState = CInt(templine)
            templine = settingsReader.ReadLine()
            CheckBox3.CheckState = CInt(templine)
            templine = settingsReader.ReadLine()
            CheckBox4.CheckState = CInt(templine)
            templine = settingsReader.ReadLine()
            ' The delay in minutes is kept between 5 and 120; any other value, such as 0 or 200,
            ' becomes 5.
            If CInt(templine) < 5 Or CInt(templine) > 120 Then templine = 5
            NumericUpDown1.Value = CDec(templine)
            a = CDate(settingsReader.ReadLine())
            DateTimePicker1.Value = a
            a = CDate(settingsReader.ReadLine())
            DateTimePicker2.Value = a
            a = CDate(settingsReader.ReadLine())
            DateTimePicker3.Value = a
            a = CDate(settingsReader.ReadLine())
            DateTimePicker4.Value = a
            settingsReader.Close()
            ' Checkbox 4 sets both the bSendSummary flag and whether TextBox15 can be edited.
            If CheckBox4.CheckState = CheckState.Checked Then
                bSendSummary = True
                TextBox15.Enabled = True
            Else
                bSendSummary = False
                TextBox15.Enabled = False
            End If
            ' The interval is in milliseconds, so a delay of 5 minutes gives 5 * 60 * 1000 =
            ' 300000.
            aTimer.Interval = NumericUpDown1.Value * 60 * 1000

            If CheckBox1.Checked Then
                aTimer.Enabled = True
            Else
                aTimer.Enabled = False
            End If

            If (CheckBox2.CheckState = CheckState.Checked) Then TextBox9.Text = TextBox9.Text + "Timer Range Option Enabled" & vbCrLf
            If (CheckBox3.CheckState = CheckState.Checked) Then TextBox9.Text = TextBox9.Text + "Date Range Option Enabled" & vbCrLf
            ' Adds a warning when the date range option is on and today is later than the end date
            ' in DateTimePicker2, comparing dates only.
            If (CheckBox3.CheckState = CheckState.Checked) And Now.Date > DateTimePicker2.Value.Date Then TextBox9.Text = TextBox9.Text + "Check date range" & vbCrLf
            If (CheckBox4.CheckState = CheckState.Checked) Then TextBox9.Text = TextBox9.Text + "Summary Email Option Enabled" & vbCrLf
            TextBox9.Text = TextBox9.Text + vbCrLf

            ' Processes pending window messages so the log text added above can be drawn while
            ' loading continues.
            Application.DoEvents()

        End If

        ' Without a filters file, slot 0 gets the first server's name and no restriction. Other
        ' slots keep only the server name copied while loading servers.
        If Not System.IO.File.Exists(Application.StartupPath & "\EmRedFilters.ini") Then

            For tic = 0 To 0

                With myFilters(tic)
                    .server = myServer(tic).name
                    .filter = "No Restriction"
                    .useroption = ""
                End With

            Next
        Else


            filtersReader = New System.IO.StreamReader(Application.StartupPath & "\EmRedFilters.ini")

            ' Only the first three lines (one entry, slot 0) are read, and they replace the name
            ' copied from the server list.
            For tic = 0 To 0
                myFilters(tic).server = filtersReader.ReadLine
                myFilters(tic).filter = filtersReader.ReadLine
                myFilters(tic).useroption = filtersReader.ReadLine
            Next
            filtersReader.Close()
        End If

        For tic = 0 To CheckedListBox1.Items.Count - 1
            ' Writes one summary line per list item. For example, a server named Home with filter
            ' No Restriction and an empty option gives "Home forwards email when No Restriction "
            ' followed by a line break.
            TextBox17.Text = (TextBox17.Text + myFilters(tic).server) + " forwards email when " + myFilters(tic).filter + " " + myFilters(tic).useroption + vbCrLf
        Next
    End Sub

    ' Passwords are saved encrypted for the Windows user (DPAPI), as base64, so the servers file
    ' does not show them to others who can read the folder.
    Private Function ProtectPassword(ByVal passWord As String) As String
        Return Convert.ToBase64String(ProtectedData.Protect(System.Text.Encoding.UTF8.GetBytes(passWord), Nothing, DataProtectionScope.CurrentUser))
    End Function

    ' A line that does not decrypt is a password saved in plain text by an earlier version, and is
    ' taken as it stands.
    Private Function UnprotectPassword(ByVal line As String) As String
        Try
            ' With scope CurrentUser, only the same Windows user can decrypt the value. Any
            ' exception, including text that is not base64, returns the line unchanged.
            Return System.Text.Encoding.UTF8.GetString(ProtectedData.Unprotect(Convert.FromBase64String(line), Nothing, DataProtectionScope.CurrentUser))
        Catch ex As Exception
            Return line
        End Try
    End Function

    Private Sub MenuItem3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem3.Click
        ' Ends the POP connection held by Pop1 before the form closes.
        Pop1.Disconnect()
        Me.Close()
    End Sub

End Class
