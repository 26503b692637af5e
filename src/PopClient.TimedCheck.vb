' Runs a mail check on each timer tick when the current time falls inside the configured schedule,
' and supplies helpers that work on the rows listed in lvwMessages. OnTimedEvent uses two
' checkboxes to decide whether a daily time window, a date range, both or neither gate the call to
' cmdConnect. It keeps aTimer off while that call runs. sendSummary mails, through Smtp1 and with
' one server's settings, the rows from that server's mailCounter entry to the end of the list.
' filterCheck tests one row against one stored filter and leaves its answer in bFilterPassed for
' the caller to read.
Imports nsoftware.IPWorks
Imports System.Threading
Imports Microsoft.Win32
Imports System.Data.SqlClient
Imports System.Math
Imports System.Timers
Imports System.Net.Sockets
Partial Public Class PopClient
    Inherits System.Windows.Forms.Form

    Friend WithEvents TextBox8 As System.Windows.Forms.TextBox
    Friend WithEvents TextBox7 As System.Windows.Forms.TextBox
    Friend WithEvents TextBox10 As System.Windows.Forms.TextBox
    Friend WithEvents TabControl1 As System.Windows.Forms.TabControl
    Friend WithEvents TextBox2 As System.Windows.Forms.TextBox
    ''' <summary>
    ''' Rows are read by index; sendSummary mails columns 1 to 4, and filterCheck matches sender
    ''' filters on column 1, subject filters on column 2 and size filters on column 4.
    ''' </summary>
    Friend WithEvents lvwMessages As System.Windows.Forms.ListView
    Friend WithEvents TextBox5 As System.Windows.Forms.TextBox
    ''' <summary>
    ''' One component serves every sendSummary call, so any optional property a send leaves unset
    ''' keeps the value it already had.
    ''' </summary>
    Friend WithEvents Smtp1 As nsoftware.IPWorks.Smtp
    Friend WithEvents TextBox6 As System.Windows.Forms.TextBox
    Friend WithEvents TextBox1 As System.Windows.Forms.TextBox
    Friend WithEvents TextBox3 As System.Windows.Forms.TextBox
    Friend WithEvents TextBox4 As System.Windows.Forms.TextBox
    Friend WithEvents TextBox11 As System.Windows.Forms.TextBox
    Friend WithEvents TextBox12 As System.Windows.Forms.TextBox
    Friend WithEvents TextBox13 As System.Windows.Forms.TextBox
    Friend WithEvents TextBox14 As System.Windows.Forms.TextBox
    Friend WithEvents txtMessage As System.Windows.Forms.TextBox

    Sub OnTimedEvent(ByVal source As Object, ByVal e As ElapsedEventArgs)
        ' The timer is stopped for the whole check so a slow cmdConnect cannot overlap the next
        ' tick, and restarted when the check is done, inside the windows or not.
        aTimer.Enabled = False
        TabControl1.SelectedIndex = 1
        ' CheckBox2 alone gates by time of day, CheckBox3 alone by date range, both checked need
        ' both, and neither checked connects on every tick.
        If CheckBox2.CheckState = CheckState.Checked And CheckBox3.CheckState = CheckState.Unchecked Then
            ' Times are compared as zero-padded 24-hour "HH:mm" strings, which sort like the times
            ' they show. An end at or before the start means the window wraps past midnight: with
            ' 22:00 to 06:00, 23:15 passes as >= 22:00 and 03:00 passes as <= 06:00, while 12:00
            ' fails both. Equal start and end make this always true.
            If Format(DateTimePicker4.Value, "HH:mm") <= Format(DateTimePicker3.Value, "HH:mm") And (Format(Now, "HH:mm") >= Format(DateTimePicker3.Value, "HH:mm") Or Format(Now, "HH:mm") <= Format(DateTimePicker4.Value, "HH:mm")) Then
                aTimer.Enabled = False
                Me.cmdConnect()
                aTimer.Enabled = True
            End If
            ' Same-day window with both ends inclusive; the end > start test keeps this branch and
            ' the one above from both firing on one tick.
            If Format(DateTimePicker4.Value, "HH:mm") > Format(DateTimePicker3.Value, "HH:mm") And Format(Now, "HH:mm") >= Format(DateTimePicker3.Value, "HH:mm") And Format(Now, "HH:mm") <= Format(DateTimePicker4.Value, "HH:mm") Then
                aTimer.Enabled = False
                Me.cmdConnect()
                aTimer.Enabled = True
            End If
        ElseIf CheckBox3.CheckState = CheckState.Checked And CheckBox2.CheckState = CheckState.Unchecked Then
            ' Dates compare as "yyyy/MM/dd" strings, so only the day counts and the first and last
            ' days are both included.
            If Format(Now, "yyyy/MM/dd") >= Format(DateTimePicker1.Value, "yyyy/MM/dd") And Format(Now, "yyyy/MM/dd") <= Format(DateTimePicker2.Value, "yyyy/MM/dd") Then
                aTimer.Enabled = False
                Me.cmdConnect()
                aTimer.Enabled = True
            End If
        ElseIf CheckBox3.CheckState = CheckState.Checked And CheckBox2.CheckState = CheckState.Checked Then
            ' The same two time-window cases as above, each also requiring today's date to lie
            ' within the range.
            If Format(DateTimePicker4.Value, "HH:mm") <= Format(DateTimePicker3.Value, "HH:mm") And (Format(Now, "HH:mm") >= Format(DateTimePicker3.Value, "HH:mm") Or Format(Now, "HH:mm") <= Format(DateTimePicker4.Value, "HH:mm")) And Format(Now, "yyyy/MM/dd") >= Format(DateTimePicker1.Value, "yyyy/MM/dd") And Format(Now, "yyyy/MM/dd") <= Format(DateTimePicker2.Value, "yyyy/MM/dd") Then
                aTimer.Enabled = False
                Me.cmdConnect()
                aTimer.Enabled = True
            End If
            If Format(DateTimePicker4.Value, "HH:mm") > Format(DateTimePicker3.Value, "HH:mm") And Format(Now, "HH:mm") >= Format(DateTimePicker3.Value, "HH:mm") And Format(Now, "HH:mm") <= Format(DateTimePicker4.Value, "HH:mm") And Format(Now, "yyyy/MM/dd") >= Format(DateTimePicker1.Value, "yyyy/MM/dd") And Format(Now, "yyyy/MM/dd") <= Format(DateTimePicker2.Value, "yyyy/MM/dd") Then
                aTimer.Enabled = False
                Me.cmdConnect()
                aTimer.Enabled = True
            End If
        Else
            ' No schedule applies, so every tick connects.
            aTimer.Enabled = False
            Me.cmdConnect()
            aTimer.Enabled = True
        End If
        ' Restarts the timer even when no branch connected.
        aTimer.Enabled = True
    End Sub
    ''' <summary>
    ''' Empties the entry fields, except TextBox6 and TextBox7, which are reset to default numbers
    ''' instead of blanks.
    ''' </summary>
    Private Sub clearTextBoxes()
        TextBox1.Text = ""
        TextBox2.Text = ""
        TextBox3.Text = ""
        TextBox4.Text = ""
        TextBox5.Text = ""
        TextBox6.Text = "110"
        TextBox7.Text = "25"
        TextBox8.Text = ""
        TextBox10.Text = ""
        TextBox11.Text = ""
        TextBox12.Text = ""
        TextBox13.Text = ""
        TextBox14.Text = ""
    End Sub
    ''' <summary>
    ''' With mailCounter 3 and five rows, rows 3 and 4 go out, each as its four column values on
    ''' separate lines followed by a *** line. The method returns at once on an empty list, but if
    ''' no rows lie past mailCounter the message still goes out with no text.
    ''' </summary>
    Public Sub sendSummary(ByVal myserverindex)
        Dim x As Short
        Dim xnum As Object
        Dim tempstring As String
        xnum = Me.lvwMessages.Items.Count
        If xnum <= 0 Then Exit Sub
        For x = mailCounter(myserverindex) To xnum - 1
            tempstring = tempstring & lvwMessages.Items.Item(x).SubItems(1).Text & Chr(13) & Chr(10)
            tempstring = tempstring & lvwMessages.Items.Item(x).SubItems(2).Text & Chr(13) & Chr(10)
            tempstring = tempstring & lvwMessages.Items.Item(x).SubItems(3).Text & Chr(13) & Chr(10)
            tempstring = tempstring & lvwMessages.Items.Item(x).SubItems(4).Text & Chr(13) & Chr(10)
            tempstring = tempstring & "***" & Chr(13) & Chr(10)
        Next
        Try
            With Me.Smtp1
                .MailPort = myServer(myserverindex).smtpport
                .Timeout = 60
                .MailServer = myServer(myserverindex).smtpserver
                .From = myServer(myserverindex).senderaddress
                .SendTo = myServer(myserverindex).destination
                .Subject = TextBox15.Text
                .MessageText = tempstring
                ' A value equal to Nothing, which for a string also covers an empty one, leaves
                ' the component's property as it was.
                If myServer(myserverindex).smtpID <> Nothing Then
                    .User = myServer(myserverindex).smtpID
                End If
                If myServer(myserverindex).smtpPassWord <> Nothing Then
                    .Password = myServer(myserverindex).smtpPassWord
                End If
                If myServer(myserverindex).fireWallHost <> Nothing Then
                    .FirewallHost = myServer(myserverindex).fireWallHost
                End If
                If myServer(myserverindex).fireWallPort <> Nothing Then
                    .FirewallPort = myServer(myserverindex).fireWallPort
                End If
                .Send()
                TextBox9.AppendText(myServer(myserverindex).name + ": summary sent" & Chr(13) & Chr(10))
                Me.txtMessage.Text = ""
            End With
        Catch
            ' Any failure in setup or sending sets bSendError and logs the error text under the
            ' server's name instead of raising it to the caller.
            bSendError = True
            TextBox9.AppendText(myServer(myserverindex).name & " Error: " & Err.Description + Chr(13) + Chr(10))
            Err.Clear()
        Finally
            ' Runs after every attempt, successful or not, and resets the cursor to the default.
            Smtp1.Disconnect()
            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
        End Try
    End Sub
    ''' <summary>
    ''' bFilterPassed starts False, so a filter text that matches none of the cases below fails;
    ''' each filter name must equal the stored text character for character.
    ''' </summary>
    Private Sub filterCheck(ByVal index, ByVal intc)
        bFilterPassed = False
        If myFilters(index).filter = "" Or myFilters(index).filter = "No Restriction" Then bFilterPassed = True
        If myFilters(index).filter = "email is from" Then
            ' InStr gives the 1-based position of useroption, or 0, and any nonzero position
            ' counts as true. An empty useroption is found at position 1, so it matches every
            ' sender here and fails the negated test below.
            If InStr(1, Me.lvwMessages.Items(intc).SubItems(1).Text, myFilters(index).useroption) Then
                bFilterPassed = True
            End If
        End If
        If myFilters(index).filter = "email is not from" Then
            If InStr(1, Me.lvwMessages.Items(intc).SubItems(1).Text, myFilters(index).useroption) = 0 Then
                bFilterPassed = True
            End If
        End If
        If myFilters(index).filter = "subject is" Then
            ' Both sides are uppercased, so this is a whole-subject match that ignores case,
            ' unlike the contains tests, which pass the text to InStr unchanged.
            Dim x As String = UCase$(Me.lvwMessages.Items(intc).SubItems(2).Text)
            If x = UCase(myFilters(index).useroption) Then
                bFilterPassed = True
            End If
        End If
        If myFilters(index).filter = "subject is not" Then
            Dim x As String = UCase$(Me.lvwMessages.Items(intc).SubItems(2).Text)
            If x <> UCase(myFilters(index).useroption) Then
                bFilterPassed = True
            End If
        End If
        If myFilters(index).filter = "subject contains" Then
            If InStr(1, Me.lvwMessages.Items(intc).SubItems(2).Text, myFilters(index).useroption) Then
                bFilterPassed = True
            End If
        End If
        If myFilters(index).filter = "subject does not contain" Then
            If InStr(1, Me.lvwMessages.Items(intc).SubItems(2).Text, myFilters(index).useroption) = 0 Then
                bFilterPassed = True
            End If
        End If
        If myFilters(index).filter = "size is less than bytes" Then
            ' CInt raises an error on a size or option that is not a whole number in Integer
            ' range, and nothing here catches it.
            If CInt(Me.lvwMessages.Items(intc).SubItems(4).Text) < CInt(myFilters(index).useroption) Then
                bFilterPassed = True
            End If
        End If
        If myFilters(index).filter = "size if more than bytes" Then
            If CInt(Me.lvwMessages.Items(intc).SubItems(4).Text) > CInt(myFilters(index).useroption) Then
                bFilterPassed = True
            End If
        End If
    End Sub

End Class
