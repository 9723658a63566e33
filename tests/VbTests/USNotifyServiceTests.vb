Imports System.Diagnostics
Imports System.Reflection

''' <summary>
''' USNotifyService: started through the Service Control Manager stand-in as the README starts it, and its
''' timer's work (CreateReports(False)) fired on the service's own class.
''' </summary>
<Collection("Hosts")>
Public Class USNotifyServiceTests
    Private ReadOnly Mail As MailServer

    ''' <summary>
    ''' xUnit supplies the shared MailServer from the "Hosts" collection. Draining its messages here
    ''' clears mail left by earlier tests, so each test's assertions see only what it sent.
    ''' </summary>
    Public Sub New(ByVal mail As MailServer)
        Me.Mail = mail
        mail.TakeMessages()
    End Sub

    ''' <summary>
    ''' The service's run history is kept in this fixed file in the test folder; its presence or
    ''' contents decide what the next tick sends.
    ''' </summary>
    Private Function HistoryFile(ByVal dir As String) As String
        Return Path.Combine(dir, "USNotifyCheckHistory.xml")
    End Function

    ''' <summary>Installs and starts the service in the Service Control Manager stand-in.</summary>
    Private Function StartHost(ByVal dir As String) As Process
        ' The host is first told to install the service executable, then started as a long-running
        ' process whose standard output reports the service state.
        Run(dir, "stubs/ServiceHost", "ServiceHost.exe", "install """ & Program("006_USNotifyService", "USNotifyService.exe") & """")
        Dim host As Process = Start(dir, "stubs/ServiceHost", "ServiceHost.exe", "start USNotifyService")
        Dim line As String
        ' This reads output until the running message appears or the stream ends. A Nothing line
        ' means the host exited first, and the assertion below fails the test instead of letting
        ' it continue against a service that never started.
        Do
            line = host.StandardOutput.ReadLine()
        Loop Until line Is Nothing OrElse line = "Service USNotifyService is running."
        Assert.NotNull(line)
        Return host
    End Function

    Private Sub StopHost(ByVal dir As String, ByVal host As Process)
        ' The stop command must answer "Stopped". The test then waits for the host process to exit
        ' so the event log is complete before it is read.
        Assert.Equal("Stopped", Run(dir, "stubs/ServiceHost", "ServiceHost.exe", "stop USNotifyService").Trim())
        host.WaitForExit()
    End Sub

    ''' <summary>The service's own class in this process, started with this test's settings.</summary>
    Private Function StartHere(ByVal dir As String) As USNotifyService.USNotifyService
        ' Settings are applied before the service object is built, so OnStart sees this test's
        ' folder and configuration.
        UseSettings(dir)
        Dim service As New USNotifyService.USNotifyService()
        ' OnStart is protected on ServiceBase, so it is called through reflection. The outer array
        ' is the argument list, and its one element is an empty String() for the args parameter.
        GetType(ServiceProcess.ServiceBase).GetMethod("OnStart", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(service, {New String() {}})
        Return service
    End Function

    <Fact>
    Public Sub Start_LogsItsConfiguration()
        Dim dir As String = NewFolder()
        WriteConfig()
        StopHost(dir, StartHost(dir))
        Dim log As String = EventLogText(dir)
        ' The configuration is logged as one entry with CRLF between lines, so the expected text
        ' must match that exact line layout.
        Assert.Contains("The service started with the following configuration: " & vbCrLf & "Server: localhost" & vbCrLf & "Reply address: wsus@contoso.com", log)
        Assert.Contains("Recipients: boss@contoso.com", log)
    End Sub

    <Fact>
    Public Sub Start_WithMissingOrIncompatibleConfiguration_LogsTheWarningAndKeepsRunning()
        Dim dir As String = NewFolder()
        ' With no config file, startup logs a load warning. The test then checks in a fresh folder
        ' that the host still reports running.
        File.Delete(ConfigFile)
        StopHost(dir, StartHost(dir))
        Assert.Contains("The service was unable to load configuration values", EventLogText(dir))
        dir = NewFolder()
        ' An old config version logs an incompatibility warning, but startup still goes on to log
        ' the configuration it uses.
        WriteConfig(version:="1")
        StopHost(dir, StartHost(dir))
        Assert.Contains("not compatible with this version of the service", EventLogText(dir))
        Assert.Contains("The service started with the following configuration", EventLogText(dir))
    End Sub

    <Fact>
    Public Sub Tick_MailsNewUpdatesAndDueReports_ThenNothingUntilDue()
        Dim dir As String = NewFolder()
        WriteConfig()
        Dim service = StartHere(dir)
        ' No history exists yet, so every enabled report is due. The mails come in the order sync
        ' notification, daily, weekly.
        service.CreateReports(False)
        Dim messages = Mail.TakeMessages()
        Assert.Equal({"Update Services synchronization notification", "Update Services daily Status report", "Update Services weekly Status report"}, messages.Select(AddressOf Subject))
        Assert.Contains("The following 5 new updates have been synchronized", messages(0))
        Assert.Contains("<a target='_blank 'href='http://support.example.com/kb/900001'>Security Update for Windows (KB900001)</a>", messages(0))
        Assert.Contains("<tr><td ><b>Severity: Critical</b>", messages(0))
        Assert.Contains("name=""UPDSRV01.ComputerStatusSummary.xml""", messages(1))
        Assert.Contains("name=""UPDSRV01.UpdateStatusSummary.xml""", messages(2))
        Assert.True(File.Exists(HistoryFile(dir)))
        ' The first tick saved the history, so an immediate second tick finds nothing new or due.
        service.CreateReports(False)
        Assert.Empty(Mail.TakeMessages())
    End Sub

    <Fact>
    Public Sub Tick_WithSyncReportOff_MailsTheDueReportAndKeepsTheNewUpdatesForLater()
        Dim dir As String = NewFolder()
        ' Sync off and weekly off: the first tick sends only the daily report. The second tick,
        ' with sync back on, still finds all 5 updates unsent, while the daily report is not due
        ' again.
        WriteConfig(weekly:=False, sync:=False)
        Dim service = StartHere(dir)
        service.CreateReports(False)
        Assert.Equal({"Update Services daily Status report"}, Mail.TakeMessages().Select(AddressOf Subject))
        WriteConfig(weekly:=False)
        service.CreateReports(False)
        Dim messages = Mail.TakeMessages()
        Assert.Equal({"Update Services synchronization notification"}, messages.Select(AddressOf Subject))
        Assert.Contains("The following 5 new updates have been synchronized", messages(0))
    End Sub

    <Fact>
    Public Sub Tick_AfterHistory_SendsOnlyWhatIsNewAndDue()
        Dim dir As String = NewFolder()
        WriteConfig()
        ' Daily was last sent 25 hours ago, which is more than a day, so it is due. Weekly was
        ' sent 2 days ago, under a week, so it is skipped. Only one update is newer than the saved
        ' sync time.
        File.WriteAllText(HistoryFile(dir), "<CheckHistory><SyncReportLastSent>" & New DateTime(2026, 12, 11, 0, 0, 0, DateTimeKind.Utc).ToString() &
            "</SyncReportLastSent><LastDailyStatusReportSent>" & DateTime.Now.AddHours(-25).ToUniversalTime().ToString() &
            "</LastDailyStatusReportSent><LastWeeklyStatusReportSent>" & DateTime.Now.AddDays(-2).ToUniversalTime().ToString() &
            "</LastWeeklyStatusReportSent></CheckHistory>")
        StartHere(dir).CreateReports(False)
        Dim messages = Mail.TakeMessages()
        Assert.Equal({"Update Services synchronization notification", "Update Services daily Status report"}, messages.Select(AddressOf Subject))
        Assert.Contains("The following 1 new updates", messages(0))
        Assert.Contains("Update for Windows (KB900003)", messages(0))
    End Sub

    <Fact>
    Public Sub Command200_MailsTestReportsAndSavesNothing()
        Dim dir As String = NewFolder()
        ' Command 200 sends test reports even with daily and weekly turned off, uses the plain
        ' status-report subject, and writes no history file.
        WriteConfig(daily:=False, weekly:=False)
        Dim host As Process = StartHost(dir)
        Assert.Equal("Running", Run(dir, "stubs/ServiceHost", "ServiceHost.exe", "command USNotifyService 200").Trim())
        StopHost(dir, host)
        Dim messages = Mail.TakeMessages()
        Assert.Equal({"Update Services synchronization notification", "Update Services Status report"}, messages.Select(AddressOf Subject))
        Assert.Contains("The following 5 new updates", messages(0))
        Assert.Contains("name=""UPDSRV01.UpdateStatusSummary.xml""", messages(1))
        Assert.False(File.Exists(HistoryFile(dir)))
    End Sub
End Class
