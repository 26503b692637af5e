' Polls each checked POP server through the Pop1 component, lists every waiting message's header
' fields and size, and hands the list to sendEmail, while other handlers edit the server list and
' control the mail monitor timer. cmdConnect walks CheckedListBox1 by index; myServer, mailCounter
' and myFilters are parallel arrays that share that index. Pop1_OnHeader fills the list row that
' cmdConnect adds just before each Retrieve, and only while MaxLines is 1. Button3 loads a server
' and switches Button1 to save mode, Button1 saves or adds, and Button2 cancels the edit.
Partial Public Class PopClient
    Inherits System.Windows.Forms.Form

    'connection process of pop to mail server
    Private Sub cmdConnect()
        ' i indexes CheckedListBox1 and the parallel arrays; x holds the server's message count; m
        ' is the 1-based POP message number.
        Dim i As Integer
        Dim x As Short
        Dim m As Integer

        'Check size of scratch pad box. Area is set to clear after 64k.
        If Len(TextBox9.Text) > 64000 Then
            TextBox9.Text = ""
        End If

        'start work for each server that has a check by the name.
        For i = 0 To CheckedListBox1.Items.Count - 1
            ' Cancel is checked once per server, so a cancel takes effect before the next server
            ' is contacted, not in the middle of a listing.
            If bCancel = True Then GoTo leave

            If CheckedListBox1.GetItemCheckState(i) = CheckState.Checked Then
                TextBox9.AppendText("Connecting to " & myServer(i).name & " at " & Now & vbCrLf)
                ' Any session left open from the previous server is closed before this server's
                ' settings are applied.
                Pop1.Disconnect()
                'Server settings to connect
                Try
                    Pop1.MailPort = myServer(i).popport
                    Pop1.MailServer = myServer(i).popServer
                    Pop1.User = myServer(i).userid
                    Pop1.Password = myServer(i).password
                    ' Lets pending UI work, including the log line just appended, run before
                    ' Connect is called.
                    Application.DoEvents()
                    Cursor.Current = System.Windows.Forms.Cursors.AppStarting
                    Pop1.Connect()
                    Cursor.Current = System.Windows.Forms.Cursors.Arrow
                Catch
                    ' A failed connect is only logged; execution continues, and any error from
                    ' reading the mailbox below is caught by the second handler, which skips to
                    ' CheckNext.
                    TextBox9.AppendText(myServer(i).name & " Error: " & Err.Number & " " & Err.Description & vbCrLf)
                    Err.Clear()
                End Try
                Cursor.Current = System.Windows.Forms.Cursors.AppStarting
                lvwMessages.Enabled = False
                lvwMessages.Items.Clear()

                'Data loop for each server
                x = Pop1.MessageCount
                Try
                    ' Pop1_OnHeader only writes to the list while MaxLines is 1, so this value
                    ' marks retrievals made for listing.
                    Pop1.MaxLines = 1

                    'if the page count reset, or was copied over then set the counter to 0
                    If mailCounter(i) > x Then mailCounter(i) = 0
                    ' Example: counter 5 and 8 messages on the server log old 5, new 3; with 3
                    ' messages and a counter of 5 the counter resets to 0, so all 3 count as new.
                    TextBox9.AppendText("Old msgs on server: " & CStr(mailCounter(i)) & " new: " & CStr(x - mailCounter(i)) & vbCrLf)

                    ' An unchanged count or an empty mailbox skips listing and sending and goes
                    ' straight to disconnect, leaving mailCounter as it was.
                    If x = mailCounter(i) Then GoTo CheckNext
                    If x = 0 Then GoTo CheckNext

                    'add values into listview.
                    For m = 1 To Pop1.MessageCount
                        Application.DoEvents()
                        lvwMessages.Items.Add(m.ToString)
                        ' Three blank sub-items reserve the From, Subject and Date columns
                        ' (sub-items 1 to 3); the size becomes sub-item 4 once Retrieve returns.
                        lvwMessages.Items.Item(m - 1).SubItems.Add("")
                        lvwMessages.Items.Item(m - 1).SubItems.Add("")
                        lvwMessages.Items.Item(m - 1).SubItems.Add("")
                        Pop1.MessageNumber = m
                        Pop1.Retrieve()
                        lvwMessages.Items.Item(m - 1).SubItems.Add(CStr(Pop1.MessageSize))
                    Next m
                Catch
                    ' A listing failure skips sendEmail and the count update, so these messages
                    ' are still treated as new on the next poll.
                    TextBox9.AppendText(myServer(i).name & " Error: " & Err.Number & " " & Err.Description & vbCrLf)
                    Err.Clear()
                    GoTo CheckNext
                End Try

                lvwMessages.Enabled = True
                Cursor.Current = System.Windows.Forms.Cursors.Arrow
                txtMessage.Text = ""
                ' sendEmail gets the server index while the listing is still in lvwMessages;
                ' bSendError is read after it returns to decide whether the count advances.
                Call sendEmail(i)

                'if send error do not overwrite current count 
                lvwMessages.Items.Clear()
                ' Stores the full count, e.g. 8, so a later poll that still finds 8 messages stops
                ' at the equality check.
                If bSendError = False Then mailCounter(i) = Pop1.MessageCount
                Pop1.Disconnect()
                cmdDelete.Enabled = False
' Both the success path and the skip paths end here; clearing bSendError stops one server's send
' failure from blocking the next server's counter update.
CheckNext:
                Pop1.Disconnect()
                Application.DoEvents()
                TextBox9.AppendText("Disconnecting" & vbCrLf & vbCrLf)
                bSendError = False
            End If
        Next
leave:
        ' Reset here so the next cmdConnect call does not start out cancelled.
        bCancel = False
    End Sub

    ''' <summary>
    ''' Works in two modes chosen by its own caption: "Save Changes" writes the text boxes back to
    ''' the record at intServerIndex; any other caption validates the fields and appends a new
    ''' server at the index equal to the current list count.
    ''' </summary>
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Dim x As Short
        Dim y As Short

        Button3.Enabled = True
        cmdDelete.Enabled = True

        'Depending on the state.. either add, or save changes
        If Button1.Text = "Save Changes" Then

            'saving modifications
            With myServer(intServerIndex)
                .popServer = TextBox1.Text
                .smtpServer = TextBox2.Text
                .userID = TextBox3.Text
                .passWord = TextBox4.Text
                .name = TextBox5.Text
                .popPort = TextBox6.Text
                .smtpPort = TextBox7.Text
                .destination = TextBox8.Text
                .senderaddress = TextBox10.Text

                .smtpID = TextBox11.Text
                .smtpPassWord = TextBox12.Text
                .fireWallHost = TextBox13.Text
                .fireWallPort = TextBox14.Text
            End With
            ' The new name is copied to myFilters and to both lists at the same index, keeping the
            ' parallel arrays aligned.
            myFilters(intServerIndex).server = myServer(intServerIndex).name
            ComboBox2.Items.Item(intServerIndex) = myServer(intServerIndex).name
            CheckedListBox1.Items.Item(intServerIndex) = myServer(intServerIndex).name
            CheckedListBox1.Refresh()

            'update filter settings
            TextBox17.Text = ""
            ' Rebuilds the whole filter summary; an empty or "No Restriction" filter gives the
            ' no-restriction wording, and any other filter is shown with its user option.
            For x = 0 To (ComboBox2.Items.Count - 1)
                If myFilters(x).filter = "" Or myFilters(x).filter = "No Restriction" Then
                    TextBox17.Text = TextBox17.Text & myFilters(x).server & " forwards email with no restriction" & vbCrLf
                Else
                    TextBox17.Text = TextBox17.Text & myFilters(x).server & " forwards email when " & myFilters(x).filter & " " & myFilters(x).useroption & vbCrLf
                End If
            Next
            clearTextBoxes()
            Button1.Text = "Add Server"
        Else
            ' Destination and the SMTP login and firewall fields (TextBox8 and TextBox11 to 14)
            ' may be left empty.
            If TextBox1.Text = "" Or TextBox2.Text = "" Or TextBox3.Text = "" Or TextBox4.Text = "" Or TextBox5.Text = "" Or TextBox6.Text = "" Or TextBox7.Text = "" Or TextBox10.Text = "" Then
                MsgBox("Alle server setting fields must be filled in.", MsgBoxStyle.OkOnly, "Error")
                Exit Sub
            End If

            'add servers counted into collection.. check the limit to see if allowed
            y = CheckedListBox1.Items.Count
            ' The new server goes at index y, so a count of 1 means one server already exists;
            ' with this check only index 0 can ever be added.
            If y = 1 Then
                MsgBox("Only " & CStr(1) & " PoP Servers allowed with this edition", MsgBoxStyle.OkOnly + MsgBoxStyle.Information, "Limit Reached")
                Exit Sub
            End If

            'save new server
            With myServer(y)
                .popServer = TextBox1.Text
                .smtpServer = TextBox2.Text
                .userID = TextBox3.Text
                .passWord = TextBox4.Text
                .name = TextBox5.Text
                .popPort = TextBox6.Text
                .smtpPort = TextBox7.Text
                .destination = TextBox8.Text
                .checked = True
                .senderaddress = TextBox10.Text

                .smtpID = TextBox11.Text
                .smtpPassWord = TextBox12.Text
                .fireWallHost = TextBox13.Text
                .fireWallPort = TextBox14.Text
            End With
            myFilters(y).server = myServer(y).name
            CheckedListBox1.Items.Add(TextBox5.Text, True)
            ComboBox2.Items.Add(myServer(y).name)     'add to combobox
            ComboBox2.Refresh()
            TextBox17.Text = TextBox17.Text & myFilters(y).server & " forwards with no restriction" & vbCrLf
            clearTextBoxes()
            MenuItem2.PerformClick()
        End If
    End Sub

    'Actions to set the buttons and textboxes on the form
    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        ' Leaves edit mode by re-enabling the buttons that Button3 disables and restoring the add
        ' caption; clearTextBoxes discards the loaded values.
        Button3.Enabled = True
        cmdDelete.Enabled = True
        clearTextBoxes()
        Button1.Text = "Add Server"
    End Sub

    Private Sub lvwMessages_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lvwMessages.Click

    End Sub


    Private Sub Pop1_OnHeader(ByVal sender As Object, ByVal e As nsoftware.IPWorks.PopHeaderEventArgs) Handles Pop1.OnHeader
        'Set the header information into the listview
        Dim infoIndex As Object

        Application.DoEvents()
        ' Headers from retrievals made with any other MaxLines value are ignored.
        If Pop1.MaxLines <> 1 Then Exit Sub

        ' Targets the newest row, which cmdConnect added just before calling Retrieve.
        infoIndex = lvwMessages.Items.Count - 1
        ' Field names are uppercased, so header case does not matter; columns are From 1, Subject
        ' 2, Date 3.
        Select Case UCase(e.Field)
            Case "SUBJECT"
                lvwMessages.Items(infoIndex).SubItems(2).Text = e.Value

            Case "FROM"
                lvwMessages.Items(infoIndex).SubItems(1).Text = e.Value

            Case "DATE"
                lvwMessages.Items(infoIndex).SubItems(3).Text = e.Value
        End Select
    End Sub

    'load the selected server settings for editing
    Private Sub Button3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button3.Click
        selectedIndex = CheckedListBox1.SelectedIndex
        ' The selection only decides whether anything is loaded; the fields come from the record
        ' at intServerIndex.
        If selectedIndex = -1 Then
        Else
            TextBox1.Text = myServer(intServerIndex).popServer
            TextBox2.Text = myServer(intServerIndex).smtpserver
            TextBox3.Text = myServer(intServerIndex).userid
            TextBox4.Text = myServer(intServerIndex).password
            TextBox5.Text = myServer(intServerIndex).name
            TextBox6.Text = myServer(intServerIndex).popport
            TextBox7.Text = myServer(intServerIndex).smtpport
            TextBox8.Text = myServer(intServerIndex).destination
            TextBox10.Text = myServer(intServerIndex).senderaddress
            ' Refreshes the stored checked flag from the list box's current check state.
            myServer(intServerIndex).checked = CheckedListBox1.GetItemCheckState(intServerIndex)
            TextBox11.Text = myServer(intServerIndex).smtpID
            TextBox12.Text = myServer(intServerIndex).smtpPassWord
            TextBox13.Text = myServer(intServerIndex).fireWallHost
            TextBox14.Text = myServer(intServerIndex).fireWallPort
            ' Load and Delete stay disabled while a record is being edited, until Button1 saves it
            ' or Button2 cancels.
            Button3.Enabled = False
            cmdDelete.Enabled = False
            Button1.Text = "Save Changes"
        End If
    End Sub

    Private Sub GroupBox3_Enter(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles GroupBox3.Enter
    End Sub

    'start or stop the mail monitor timer
    Private Sub CheckBox1_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckBox1.CheckedChanged
        If CheckBox1.Checked = True Then
            aTimer.Enabled = True
            ' Minutes to milliseconds, e.g. 5 gives 300000.
            aTimer.Interval = NumericUpDown1.Value * 60 * 1000
        Else
            aTimer.Enabled = False
        End If
    End Sub

    'send summary option checked
    Private Sub CheckBox4_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckBox4.CheckedChanged
        If CheckBox4.CheckState = CheckState.Checked Then
            ' bSendSummary holds the option for other code, and TextBox15 is editable only while
            ' the option is on.
            bSendSummary = True
            TextBox15.Enabled = True
        Else
            bSendSummary = False
            TextBox15.Enabled = False
        End If
    End Sub

    'when clicked, hide or display mail monitor
    Private Sub Button5_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button5.Click
        ' Each click flips the monitor panel between shown and hidden.
        If GroupBox4.Visible <> True Then
            GroupBox4.Visible = True
        Else : GroupBox4.Visible = False
        End If
    End Sub

    'change interval on mail monitor
    Private Sub NumericUpDown1_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles NumericUpDown1.ValueChanged
        ' The timer is stopped while the interval changes and then re-enabled only if CheckBox1 is
        ' checked, so a new value never starts a stopped monitor.
        aTimer.Enabled = False
        aTimer.Interval = NumericUpDown1.Value * 60 * 1000
        aTimer.Enabled = CheckBox1.Checked

    End Sub

End Class
