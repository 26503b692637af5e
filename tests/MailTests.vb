Imports System.IO
Imports netDumbster.smtp

' Needs dovecot on 127.0.0.1:10110 serving tests/dovecot/mail from POP_DIR, as tests/run.sh starts it.
Public Class MailTests
    Inherits FormTest

    Private smtp As SimpleSmtpServer
    ''' <summary>
    ''' Path.Combine throws when POP_DIR is not set, so without it every test here fails while the
    ''' class is being built.
    ''' </summary>
    Private ReadOnly Mailbox As String = Path.Combine(Environment.GetEnvironmentVariable("POP_DIR"), "home/alice/Maildir")

    Private Function Subjects() As String
        ' The subjects are sorted and joined with |, so a check ignores arrival order, for example
        ' Big report|Invoice 1|Meeting notes.
        Return String.Join("|", smtp.ReceivedEmail.Select(Function(m) m.Headers("Subject")).OrderBy(Function(subject) subject))
    End Function

    ''' <summary>
    ''' Index 0 of ComboBox2 is WriteAccount's only account, so Button4 stores the filter in
    ''' myFilters(0).
    ''' </summary>
    Private Sub SetFilter(ByVal filter As String, ByVal criteria As String)
        form.TabControl1.SelectedIndex = 2
        form.ComboBox2.SelectedIndex = 0
        form.ComboBox1.SelectedItem = filter
        form.TextBox16.Text = criteria
        form.Button4.PerformClick()
    End Sub

    Private Sub Tick()
        ' This runs one mail check at once, instead of waiting for aTimer to elapse.
        form.OnTimedEvent(form.aTimer, Nothing)
    End Sub

    Public Sub New()
        WriteAccount()
        Start()
        form.TabControl1.SelectedIndex = 1
    End Sub

    Public Overrides Sub Dispose()
        ' Only some tests start the SMTP server. Stopping it frees port 10025 for the next test.
        If smtp IsNot Nothing Then smtp.Stop()
        MyBase.Dispose()
    End Sub

    ' The size the POP3 server lists: the stored message with CRLF line ends.
    Private Function ListedSize(ByVal name As String) As Integer
        ' For example, a stored file a LF b LF of 4 characters lists as 6. Length counts
        ' characters, which equals bytes only while the text is ASCII.
        Return File.ReadAllText(Directory.GetFiles(Mailbox, name & "*", SearchOption.AllDirectories)(0)).Replace(vbLf, vbCrLf).Length
    End Function

    <Fact>
    Public Sub TestConnectionListsEveryMessage()
        form.Button6.PerformClick()
        Assert.Equal(3, form.lvwMessages.Items.Count)
        ' Row 2 is message 3. Button6_Click adds these three columns blank, so sender, subject and
        ' date are expected to be filled while Retrieve runs. The full listed size is expected in
        ' the fifth column even though MaxLines is 1.
        Dim row = form.lvwMessages.Items(2).SubItems
        Assert.Equal("carol@example.org", row(1).Text)
        Assert.Equal("Big report", row(2).Text)
        Assert.Equal("Thu, 3 Dec 2026 12:00:00 +0000", row(3).Text)
        Assert.Equal(CStr(ListedSize("1000000003")), row(4).Text)
        Assert.Contains("Connection to Test OK. Emails on server: 3", form.TextBox9.Text)
        Assert.Contains("Test Completed", form.TextBox9.Text)
    End Sub

    <Fact>
    Public Sub TestConnectionLogsAWrongPassword()
        ' Connect then throws, and Button6_Click logs the error, moves on and still ends with Test
        ' Completed.
        form.myServer(0).passWord = "wrong"
        form.Button6.PerformClick()
        Assert.Empty(form.lvwMessages.Items)
        Assert.Contains("Test Error:", form.TextBox9.Text)
        Assert.Contains("Test Completed", form.TextBox9.Text)
    End Sub

    <Fact>
    Public Sub SetFilterShowsItAndRefusesEmptyCriteria()
        SetFilter("subject contains", "report")
        Assert.Equal("Test forwards email when subject contains report" & vbCrLf, form.TextBox17.Text)
        ' Empty criteria for a filter other than No Restriction open the Missing Information box
        ' and exit before saving, so the earlier filter stays.
        Assert.Equal("Missing Information", CloseDialog(Sub() SetFilter("email is from", "")))
        Assert.Equal("subject contains", form.myFilters(0).filter)
    End Sub

    ''' <summary>
    ''' Each row gives a filter, its criteria and the sorted subjects expected to be forwarded. The
    ''' subject is row expects a match despite different letter case.
    ''' </summary>
    <Theory>
    <InlineData("No Restriction", "", "Big report|Invoice 1|Meeting notes")>
    <InlineData("email is from", "alice", "Invoice 1")>
    <InlineData("subject is", "MEETING NOTES", "Meeting notes")>
    <InlineData("subject contains", "report", "Big report")>
    <InlineData("size is less than bytes", "1000", "Invoice 1|Meeting notes")>
    Public Sub TickForwardsWhatTheFilterPasses(ByVal filter As String, ByVal criteria As String, ByVal forwarded As String)
        smtp = SimpleSmtpServer.Start(10025)
        SetFilter(filter, criteria)
        form.CheckBox1.Checked = True
        Tick()
        Assert.Equal(forwarded, Subjects())
        For Each message In smtp.ReceivedEmail
            Assert.Equal("alice@example.org", message.Headers("From"))
            Assert.Equal("bob@example.org", message.Headers("To"))
        Next
        ' Each rejected message logs skipping... once, so email is from alice, which forwards one
        ' message, expects two.
        Assert.Equal(3 - forwarded.Split("|"c).Length, System.Text.RegularExpressions.Regex.Matches(form.TextBox9.Text, "skipping\.\.\.").Count)
        Assert.EndsWith("Emails sent: " & forwarded.Split("|"c).Length & vbCrLf & "Disconnecting" & vbCrLf & vbCrLf, form.TextBox9.Text)
    End Sub

    ' A first start, with no EmRed.ini yet.
    <Fact>
    Public Sub TimerChecksMailOnlyWhileCheckBox1IsOn()
        ' Elapsed runs on the form's thread, so the loop pumps messages with DoEvents. The
        ' 20-second limit makes missing mail fail the test instead of hanging it.
        smtp = SimpleSmtpServer.Start(10025)
        form.NumericUpDown1.Value = 10
        Assert.False(form.aTimer.Enabled)
        form.CheckBox1.Checked = True
        form.aTimer.Interval = 100
        Dim until As Date = Now.AddSeconds(20)
        Do While smtp.ReceivedEmailCount < 3 And Now < until
            Application.DoEvents()
        Loop
        Assert.Equal(3, smtp.ReceivedEmailCount)
    End Sub

    <Fact>
    Public Sub NextTickForwardsOnlyNewMessages()
        smtp = SimpleSmtpServer.Start(10025)
        Tick()
        Assert.Equal(3, smtp.ReceivedEmailCount)
        ' An unchanged mailbox is expected to forward nothing, so only messages beyond those
        ' already counted are sent.
        Tick()
        Assert.Equal(3, smtp.ReceivedEmailCount)
        ' The message is deleted by any name starting 1000000004 in every subfolder, because the
        ' POP3 server may move it out of new. The Finally keeps the shared mailbox at three
        ' messages even if the tick throws.
        Dim added As String = Path.Combine(Mailbox, "new", "1000000004.M4.test")
        File.WriteAllText(added, "From: dave@example.org" & vbLf & "Subject: Late news" & vbLf & vbLf & "Just in." & vbLf)
        Try
            Tick()
        Finally
            For Each stored In Directory.GetFiles(Mailbox, "1000000004*", SearchOption.AllDirectories)
                File.Delete(stored)
            Next
        End Try
        Assert.Equal("Big report|Invoice 1|Late news|Meeting notes", Subjects())
        Assert.Contains("Old msgs on server: 3 new: 1", form.TextBox9.Text)
        ' The stored LF lines arrive as CRLF, and the body after the blank line arrives whole.
        Assert.EndsWith(vbCrLf & vbCrLf & "Just in." & vbCrLf, smtp.ReceivedEmail.First(Function(m) m.Headers("Subject") = "Late news").Data)
    End Sub

    ' Offsets from now: hours for the time window (CheckBox2), days for the date range (CheckBox3).
    <Theory>
    <InlineData(True, -1, 1, False, 0, 0, True)>
    <InlineData(True, 1, 2, False, 0, 0, False)>
    <InlineData(True, -1, -2, False, 0, 0, True)>
    <InlineData(True, 1, -1, False, 0, 0, False)>
    <InlineData(False, 0, 0, True, -1, 1, True)>
    <InlineData(False, 0, 0, True, 1, 2, False)>
    <InlineData(True, -1, 1, True, 1, 2, False)>
    Public Sub TickForwardsOnlyInsideTheWindows(ByVal time As Boolean, ByVal fromHour As Integer, ByVal toHour As Integer,
                                               ByVal dates As Boolean, ByVal fromDay As Integer, ByVal toDay As Integer, ByVal forwards As Boolean)
        ' Rows three and four end before they start, and the expected results treat such a window
        ' as running past midnight. So an hour ago to two hours ago includes now, while an hour
        ' ahead to an hour ago does not. The last row shows both windows must pass.
        smtp = SimpleSmtpServer.Start(10025)
        form.CheckBox2.Checked = time
        form.DateTimePicker3.Value = Now.AddHours(fromHour)
        form.DateTimePicker4.Value = Now.AddHours(toHour)
        form.CheckBox3.Checked = dates
        form.DateTimePicker1.Value = Now.AddDays(fromDay)
        form.DateTimePicker2.Value = Now.AddDays(toDay)
        Tick()
        Assert.Equal(If(forwards, 3, 0), smtp.ReceivedEmailCount)
        Assert.True(form.aTimer.Enabled)
    End Sub

    <Fact>
    Public Sub SummaryReplacesForwarding()
        smtp = SimpleSmtpServer.Start(10025)
        ' With CheckBox4 on, one summary with TextBox15 as its subject is expected instead of the
        ' three forwarded messages.
        form.CheckBox4.Checked = True
        form.TextBox15.Text = "Mail summary"
        Tick()
        Assert.Equal("Mail summary", Subjects())
        Dim body As String = smtp.ReceivedEmail(0).Data
        For Each line In {"alice@example.org", "Meeting notes", "Thu, 3 Dec 2026 12:00:00 +0000", CStr(ListedSize("1000000003")), "***"}
            Assert.Contains(line, body)
        Next
        Assert.Contains("Test: summary sent", form.TextBox9.Text)
    End Sub

    <Fact>
    Public Sub CancelStopsTheTestAndTheNextTickOnce()
        smtp = SimpleSmtpServer.Start(10025)
        ' bCancel is set first, so Button6_Click leaves at its first server without connecting.
        ' The counts below expect the flag to stop only the next tick.
        form.cmdCancel.PerformClick()
        form.Button6.PerformClick()
        Assert.Empty(form.lvwMessages.Items)
        Assert.DoesNotContain("Connection to", form.TextBox9.Text)
        Tick()
        Assert.Equal(0, smtp.ReceivedEmailCount)
        Tick()
        Assert.Equal(3, smtp.ReceivedEmailCount)
    End Sub

    <Fact>
    Public Sub ASendErrorIsLoggedAndRetriedNextTick()
        ' No SMTP server listens on 10025 yet, so sending fails. Because mailCounter(0) stays 0,
        ' the next tick, with the server up, sends all three.
        Tick()
        Assert.Contains("Test Error:", form.TextBox9.Text)
        Assert.DoesNotContain("Emails sent", form.TextBox9.Text)
        Assert.Equal(0, form.mailCounter(0))
        smtp = SimpleSmtpServer.Start(10025)
        Tick()
        Assert.Equal(3, smtp.ReceivedEmailCount)
    End Sub
End Class
