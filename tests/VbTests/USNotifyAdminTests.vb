Imports System.Reflection
Imports System.Xml.Linq

''' <summary>USNotifyAdmin's own form, opened in this process on the test display.</summary>
<Collection("Hosts")>
Public Class USNotifyAdminTests
    Private ReadOnly Mail As MailServer

    Public Sub New(ByVal mail As MailServer)
        Me.Mail = mail
        ' xUnit builds a new instance for each test, so draining here drops mail left by earlier
        ' tests. Each test's Single() then sees only its own message.
        mail.TakeMessages()
    End Sub

    Private Function Box(ByVal form As Form, ByVal name As String) As CheckBox
        Return Desktop.Find(Of CheckBox)(form, name)
    End Function

    Private Function Text(ByVal form As Form, ByVal name As String) As TextBox
        Return Desktop.Find(Of TextBox)(form, name)
    End Function

    ''' <summary>Closes the form, answering its questions (save settings, start the service) in turn.</summary>
    Private Function CloseAnswering(ByVal form As Form, ByVal ParamArray answers As String()) As List(Of String)
        Using dialogs As New DialogAnswerer(answers)
            ' Close runs the form's closing handlers, which ask their questions in turn. Close
            ' returns after the answerer has closed them. Any question beyond the given answers
            ' gets the dialog's first button.
            form.Close()
            Return dialogs.Seen
        End Using
    End Function

    Private Sub InstallService(ByVal dir As String)
        ' The service program's path is quoted so that the stub host receives it as a single
        ' argument.
        Run(dir, "stubs/ServiceHost", "ServiceHost.exe", "install """ & Program("006_USNotifyService", "USNotifyService.exe") & """")
    End Sub

    <Fact>
    Public Sub Open_ShowsTheSavedSettings_OrSaysAnOldFileIsIncompatible()
        ' ConfigFile is a fixed absolute path shared by every test, so each test writes it before
        ' opening the form.
        WriteConfig(daily:=False, weekly:=True)
        Dim form = Desktop.Open(Of USNotifyAdmin.MainForm)(NewFolder())
        Assert.Equal("localhost", Text(form, "smtpServer").Text)
        Assert.Equal("wsus@contoso.com", Text(form, "ReplyAddress").Text)
        Assert.Equal("boss@contoso.com", Text(form, "StatusRecipientsTxt").Text)
        Assert.True(Box(form, "SendStatusCheckBox").Checked)
        Assert.True(Box(form, "WeeklyStatusChk").Checked)
        Assert.False(Box(form, "DailyStatusChk").Checked)
        Assert.True(Box(form, "SendAttachmentChk").Enabled)
        CloseAnswering(form, "No")
        ' A file without a Version attribute is rejected, and the form falls back to its default
        ' settings.
        File.WriteAllText(ConfigFile, "<Service><hostname>old.contoso.com</hostname></Service>")
        ' The answerer must exist before Open, because the message appears while Show is pumping
        ' events for the new form.
        Using dialogs As New DialogAnswerer("OK")
            form = Desktop.Open(Of USNotifyAdmin.MainForm)(NewFolder())
            Assert.Contains("not compatible with this version of the application", dialogs.Seen.Single())
        End Using
        Assert.Equal("smtp.mycompany.com", Text(form, "smtpServer").Text)
        CloseAnswering(form, "No")
    End Sub

    <Fact>
    Public Sub OK_SavesInTheOrderTheServiceReads_AndStartsTheService()
        Dim dir As String = NewFolder()
        WriteConfig()
        InstallService(dir)
        Dim form = Desktop.Open(Of USNotifyAdmin.MainForm)(dir)
        Text(form, "ReplyAddress").Text = "admin@contoso.com"
        Text(form, "StatusRecipientsTxt").Text = "team@contoso.com"
        Box(form, "DailyStatusChk").Checked = False
        Dim seen As List(Of String)
        Using dialogs As New DialogAnswerer("Yes")
            Desktop.Find(Of Button)(form, "MyOKButton").PerformClick()
            seen = dialogs.Seen
        End Using
        Assert.Equal({"The service is not running. Start the service?"}, seen)
        ' After the service question is answered, the OK button has saved the settings and closed
        ' the form.
        Assert.True(form.IsDisposed)
        Dim saved As XElement = XDocument.Load(ConfigFile).Root
        Assert.Equal("2", saved.Attribute("Version").Value)
        Assert.Equal({"hostname", "ReplyAddress", "SendSyncReport", "SyncReportRecipients", "SendStatusReportDaily", "SendStatusReportWeekly", "SendStatusReportAttachments", "StatusReportRecipients"},
                     saved.Elements().Select(Function(e) e.Name.LocalName))
        Assert.Equal({"localhost", "admin@contoso.com", "True", "admins@contoso.com", "False", "True", "True", "team@contoso.com"}, saved.Elements().Select(Function(e) e.Value))
        Assert.Equal("Running", Run(dir, "stubs/ServiceHost", "ServiceHost.exe", "status USNotifyService").Trim())
        ' The service is stopped before the event log is read. The log lands under dir/events
        ' through the MONO_EVENTLOG_TYPE setting, and it records the settings the service read
        ' when it started.
        Run(dir, "stubs/ServiceHost", "ServiceHost.exe", "stop USNotifyService")
        Assert.Contains("Reply address: admin@contoso.com", EventLogText(dir))
        Assert.Contains("Send Daily Status report: False", EventLogText(dir))
    End Sub

    <Fact>
    Public Sub CloseAfterAnEdit_SavesOnYesOnly_AndStaysOpenOnCancel()
        WriteConfig()
        Dim form = Desktop.Open(Of USNotifyAdmin.MainForm)(NewFolder())
        Text(form, "ReplyAddress").Text = "no@contoso.com"
        ' Cancel keeps the form open and opens nothing further, so only one dialog is seen. The
        ' unused "No" is dropped along with the answerer.
        Assert.Equal({"Save settings before exiting?"}, CloseAnswering(form, "Cancel", "No"))
        Assert.False(form.IsDisposed)
        ' Answering "No" to the save question leaves the file unchanged, and the service question
        ' then follows.
        Assert.Equal({"Save settings before exiting?", "The service is not running. Start the service?"}, CloseAnswering(form, "No", "No"))
        Assert.Contains("<ReplyAddress>wsus@contoso.com</ReplyAddress>", File.ReadAllText(ConfigFile))
        form = Desktop.Open(Of USNotifyAdmin.MainForm)(NewFolder())
        Text(form, "ReplyAddress").Text = "yes@contoso.com"
        CloseAnswering(form, "Yes", "No")
        Assert.Contains("<ReplyAddress>yes@contoso.com</ReplyAddress>", File.ReadAllText(ConfigFile))
    End Sub

    <Fact>
    Public Sub Checkboxes_EnableAndClearTheFieldsTheyGovern()
        WriteConfig()
        Dim form = Desktop.Open(Of USNotifyAdmin.MainForm)(NewFolder())
        ' Clearing the sync box disables its recipients field. The attachment box stays enabled
        ' while either the daily or the weekly box is checked, and is cleared and disabled once
        ' both are off. Clearing the master status box clears the daily box and disables both
        ' schedules and the recipients field.
        Box(form, "SendSyncReportChk").Checked = False
        Assert.False(Text(form, "SyncRecipientsTxt").Enabled)
        Box(form, "DailyStatusChk").Checked = False
        Assert.True(Box(form, "SendAttachmentChk").Enabled)
        Box(form, "WeeklyStatusChk").Checked = False
        Assert.False(Box(form, "SendAttachmentChk").Checked)
        Assert.False(Box(form, "SendAttachmentChk").Enabled)
        Box(form, "DailyStatusChk").Checked = True
        Assert.True(Box(form, "SendAttachmentChk").Enabled)
        Box(form, "SendStatusCheckBox").Checked = False
        Assert.False(Box(form, "DailyStatusChk").Checked)
        Assert.False(Box(form, "DailyStatusChk").Enabled)
        Assert.False(Box(form, "WeeklyStatusChk").Enabled)
        Assert.False(Text(form, "StatusRecipientsTxt").Enabled)
        CloseAnswering(form, "No", "No")
    End Sub

    <Fact>
    Public Sub Test_MailsTheSettingsToTheReplyAddress_OrShowsTheError()
        WriteConfig()
        Dim form = Desktop.Open(Of USNotifyAdmin.MainForm)(NewFolder())
        Dim seen As List(Of String)
        ' The first test mail goes through the local MailServer on port 25. The second uses a host
        ' under the reserved .invalid domain, which never resolves, so it fails and shows the
        ' error message.
        Using dialogs As New DialogAnswerer("OK", "OK")
            Desktop.Find(Of Button)(form, "MyTestButton").PerformClick()
            Text(form, "smtpServer").Text = "nosuchhost.invalid"
            Desktop.Find(Of Button)(form, "MyTestButton").PerformClick()
            seen = dialogs.Seen
        End Using
        Assert.Equal({"A test email message has been sent to wsus@contoso.com", "There was a problem sending the test email message"}, seen)
        Dim message As String = Mail.TakeMessages().Single()
        Assert.Equal("Update Services Notifications Test Message from UPDSRV01", Subject(message))
        Assert.Contains("To: <wsus@contoso.com>", message)
        Assert.Contains("Content-Type: text/html", message)
        ' The message body lists the settings as HTML.
        Assert.Contains("<b>SMTP Server name:&nbsp</b> localhost", message)
        CloseAnswering(form, "No", "No")
    End Sub

    <Fact>
    Public Sub DoubleClickOnTheIcon_SendsCommand200ToTheRunningService()
        Dim dir As String = NewFolder()
        WriteConfig()
        InstallService(dir)
        Dim host = Start(dir, "stubs/ServiceHost", "ServiceHost.exe", "start USNotifyService")
        ' ReadLine blocks until the host prints its first line, which the test takes to mean the
        ' service is running before the form opens.
        host.StandardOutput.ReadLine()
        Dim form = Desktop.Open(Of USNotifyAdmin.MainForm)(dir)
        Using dialogs As New DialogAnswerer("OK", "OK")
            GetType(Control).GetMethod("OnDoubleClick", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(Desktop.Find(Of PictureBox)(form, "WusIcon"), {EventArgs.Empty})
            Assert.Equal({"Sending test commands to service", "Command Sent"}, dialogs.Seen)
        End Using
        ' With no answers given, any dialog that closing opens gets its first button.
        CloseAnswering(form)
        Run(dir, "stubs/ServiceHost", "ServiceHost.exe", "stop USNotifyService")
        ' Command 200 made the running service send a sync notification and then a status report.
        ' The service is stopped first so that both messages have arrived, and TakeMessages
        ' returns them oldest first.
        Assert.Equal({"Update Services synchronization notification", "Update Services Status report"}, Mail.TakeMessages().Select(AddressOf Subject))
    End Sub
End Class
