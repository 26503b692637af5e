' Forwards messages fetched over POP to each server entry's SMTP destination, and keeps the server
' list, its check marks and the filter summary in step with the myServer and myFilters arrays.
' sendEmail walks the message list from the server's mailCounter position. For each row it
' retrieves the message with Pop1, copies its headers and body into Smtp1, and sends it only when
' filterCheck leaves bFilterPassed True. The check-list handler copies check states into myServer
' and records the selection in intServerIndex. cmdDelete_Click closes the gap left by a deleted
' entry, then rebuilds both list controls and TextBox17.
Option Strict Off
Option Explicit On
Imports nsoftware.IPWorks
Imports System.Data.OleDb

Partial Public Class PopClient
	Inherits System.Windows.Forms.Form

	''' <summary>
	''' Set to CheckedListBox1.SelectedIndex on each selection change, so it holds -1 when nothing
	''' is selected.
	''' </summary>
	Public intServerIndex As Object
	''' <summary>
	''' Declared WithEvents, so the PerformClick after a deletion runs its Click handler.
	''' </summary>
	Friend WithEvents MenuItem2 As System.Windows.Forms.MenuItem
	
	'Code for the specified forwarding module
	
	Private Sub sendEmail(ByVal myServerIndex As Object)
		Dim i As Short
        Dim totalMessages As Object
		Dim totalsent As Short




		'that displays how many emails have been forwarded when finished

        totalMessages = lvwMessages.Items.Count

		' An empty list view ends the call before anything is logged. totalMessages is an Object,
		' so this comparison is late bound under Option Strict Off.
		If (totalMessages <= 0) Then Exit Sub
		
		TextBox9.AppendText("Starting to forward emails..." & vbCrLf)

        ' When a summary is requested, sendSummary replaces per-message forwarding and no message
        ' is retrieved here.
        If (bSendSummary = True) Then
            sendSummary(myServerIndex)
            Exit Sub

        End If

		
		' Starts at this server's mailCounter entry rather than zero, so earlier rows are skipped.
		For i = mailCounter(myServerIndex) To totalMessages - 1
            ' bCancel is checked only between messages, so a message already in progress finishes
            ' first.
            If (bCancel = True) Then
                Exit For
            End If


            ' With IPWorks, a MaxLines of 0 retrieves the whole message rather than a limited
            ' number of lines.
            Pop1.MaxLines = 0

            ' POP message numbers start at 1, so list row 0 is message 1 and row 4 is message 5.
            Pop1.MessageNumber = i + 1 ' get message number


                Cursor.Current = Cursors.AppStarting

                Pop1.Retrieve()


                txtMessage.Text = Pop1.MessageText


            Cursor.Current = Cursors.WaitCursor

            'set the smtp properties for the recieving email server to forward to
            Try


                With Smtp1
                    .Timeout = 60
                    .MailPort = myServer(myServerIndex).smtpport

                    .MailServer = myServer(myServerIndex).smtpserver
                    .From = myServer(myServerIndex).senderaddress

                    ' The original headers are carried over, while Subject comes from the third
                    ' column of the list row.
                    .OtherHeaders = Pop1.MessageHeaders
                    .SendTo = myServer(myServerIndex).destination

                    .Subject = lvwMessages.Items.Item(i).SubItems(2).Text

                    .MessageText = txtMessage.Text

                    ' Credentials and firewall settings are assigned only when present. Otherwise
                    ' Smtp1 keeps whatever value it already holds.
                    If myServer(myServerIndex).smtpID <> Nothing Then
                        .User = myServer(myServerIndex).smtpID
                    End If

                    If myServer(myServerIndex).smtpPassWord <> Nothing Then
                        .Password = myServer(myServerIndex).smtpPassWord
                    End If

                    If myServer(myServerIndex).fireWallHost <> Nothing Then

                        .FirewallHost = myServer(myServerIndex).fireWallHost

                    End If


                    If myServer(myServerIndex).fireWallPort <> Nothing Then

                        .FirewallPort = myServer(myServerIndex).fireWallPort

                    End If

                End With

                ' bFilterPassed is read right after filterCheck runs for this server and row, so
                ' these steps must stay in this order.
                filterCheck(myServerIndex, i)


                If bFilterPassed = True Then
                    totalsent = totalsent + 1
                    Smtp1.Send()


                    TextBox9.AppendText("sending..." & Smtp1.Subject & vbCrLf)

                End If

                If bFilterPassed = False Then

                    TextBox9.AppendText("skipping..." & Smtp1.Subject & vbCrLf)

                End If

                txtMessage.Text = ""

            Catch ex As Exception


                ' The first failure sets bSendError and ends the loop. The Finally block still
                ' runs, so Disconnect is called twice on this path.
                bSendError = True
                TextBox9.AppendText(myServer(myServerIndex).name & " Error: " & Err.Description & vbCrLf)
                Err.Clear()

                Smtp1.Disconnect()

                Exit For

            Finally
                'disconnect from the email server that recieves
                Smtp1.Disconnect()
                Cursor.Current = Cursors.Default

            End Try

        Next i


        ' The count is shown only while bSendError is False. This method sets the flag but never
        ' clears it.
        If bSendError = False Then

            TextBox9.AppendText("Emails sent: " & totalsent & vbCrLf)

        End If
		
	End Sub
	
	Private Sub CheckedListBox1_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles CheckedListBox1.SelectedIndexChanged
		
		
		Dim i As Short
		

		
		' Copies each item's check state into myServer by position, so list order must match array
		' order.
		For i = 0 To CheckedListBox1.Items.Count - 1
			If CheckedListBox1.GetItemCheckState(i) = CheckState.Checked Then
				
				myServer(i).checked = True
			Else
				myServer(i).checked = False
			End If
		Next 
		
		intServerIndex = CheckedListBox1.SelectedIndex
		
		
	End Sub
	
	Private Sub cmdDelete_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdDelete.Click
		
		Dim intCount As Short
		Dim intpos As Short
		
		If CheckedListBox1.SelectedIndex = -1 Then
			Exit Sub 'selected nothing
		End If
		
		intCount = CheckedListBox1.SelectedIndex
		
		' Shifts every entry after the selected one down by one index in both myServer and
		' myFilters. For example, with four items and index 1 selected, entries 2, 3 and 4 move
		' into 1, 2 and 3.
		For intCount = intCount To CheckedListBox1.Items.Count - 1
			
			' Deleting the last item copies nothing; that entry is dropped only by the shorter
			' rebuild below.
			If CheckedListBox1.Items.Count - 1 > CheckedListBox1.SelectedIndex Then
				
				With myServer(intCount)
					.popServer = myServer(intCount + 1).popserver
					.smtpserver = myServer(intCount + 1).smtpserver
					.userid = myServer(intCount + 1).userid
					.password = myServer(intCount + 1).password
					.name = myServer(intCount + 1).name
					.popport = myServer(intCount + 1).popport
					.smtpport = myServer(intCount + 1).smtpport
					.destination = myServer(intCount + 1).destination
					.checked = myServer(intCount + 1).checked
                    .senderaddress = myServer(intCount + 1).senderaddress
                    .smtpID = myServer(intCount + 1).smtpid
                    .smtpPassWord = myServer(intCount + 1).smtppassword
                    .FirewallHost = myServer(intCount + 1).fireWallHost
                    .FirewallPort = myServer(intCount + 1).fireWallPort
				End With
				
				
				With myFilters(intCount)
					.server = myFilters(intCount + 1).server
					.filter = myFilters(intCount + 1).filter
                    .useroption = myFilters(intCount + 1).useroption
				End With
				
				
			End If
			
			
			' With two items and the first selected, entry 1 has just moved into 0. Entry 1 is
			' then cleared and the lists are rebuilt with only entry 0, checked.
			If CheckedListBox1.SelectedIndex = 0 And CheckedListBox1.Items.Count = 2 Then
				
				'remove the server from the display
				myServer(intCount + 1) = Nothing
				myFilters(intCount + 1) = Nothing
				
				CheckedListBox1.Items.Clear()
				ComboBox2.Items.Clear()
				
				ComboBox2.Items.Add(myServer(0).name)
				CheckedListBox1.Items.Add(myServer(0).name)
				CheckedListBox1.SetItemChecked(0, True)
				
				ComboBox2.Refresh()
				CheckedListBox1.Refresh()
				
				
				'refresh settings to default in the form.
				Call clearTextBoxes()
				
				
				TextBox17.Text = ""
				
                ' Builds the same per-server filter summary as at the end of the method.
                For intpos = 0 To ComboBox2.Items.Count - 1

                    If myFilters(intpos).filter = "" Or myFilters(intpos).filter = "No Restriction" Or myFilters(intpos).filter = Nothing Then

                        TextBox17.Text = TextBox17.Text + myFilters(intpos).server + " forwards email with no restriction" + vbCrLf

                    Else

                        TextBox17.AppendText(myFilters(intpos).server + " forwards email when " + myFilters(intpos).filter + " " + myFilters(intpos).useroption + vbCrLf)

                    End If

                Next

				Exit Sub
				
			Else
				System.Windows.Forms.Application.DoEvents()
				
			End If
			
			
			
		Next 
		
		CheckedListBox1.Items.Clear()
		ComboBox2.Items.Clear()
		
		' After the loop, intCount equals the old item count, so this re-adds Count - 1 entries
		' (with four items, indexes 0 to 2). Each re-added item is checked regardless of its
		' stored checked flag.
		For intpos = 0 To intCount - 2
			
			CheckedListBox1.Items.Add(myServer(intpos).name)
			CheckedListBox1.SetItemChecked(intpos, True)
			ComboBox2.Items.Add(myServer(intpos).name)
			
			
			
		Next 
		
		ComboBox2.Refresh()
		CheckedListBox1.Refresh()
		
		Call clearTextBoxes()
		
		MenuItem2.PerformClick()
		
		TextBox17.Text = ""

        For intCount = 0 To ComboBox2.Items.Count - 1

            ' Writes one line per remaining server. An empty, Nothing or "No Restriction" filter
            ' is reported as unrestricted.
            If myFilters(intCount).filter = "" Or myFilters(intCount).filter = "No Restriction" Or myFilters(intCount).filter = Nothing Then

                TextBox17.Text = TextBox17.Text + myFilters(intCount).server + " forwards email with no restriction" + vbCrLf

            Else

                TextBox17.AppendText(myFilters(intCount).server + " forwards email when " + myFilters(intCount).filter + " " + myFilters(intCount).useroption + vbCrLf)

            End If

        Next
		
	End Sub
End Class
