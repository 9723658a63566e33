' Runs as a Windows service that e-mails HTML reports about an update server, which it reaches
' through the Update Services administration API. Each timer tick calls CreateReports.
' CreateReports connects to the server and fills the shared Server and wusServerName fields, asks
' CreateSyncReport and CreateStatusReport to build HTML into StringBuilders, and hands those to
' SendEmail. Settings come from an XML config file, which each report builder reloads. The times
' of the last sent reports persist in a history XML file that is read at start and rewritten after
' each sent report. Optional XML attachments are written to disk first and then read back by
' SendEmail from the same paths.
Imports System.ComponentModel
Imports System.ServiceProcess
Imports System.IO
Imports System.Xml
Imports System.Web.Mail
Imports System.Text
Imports Microsoft.UpdateServices.Administration

Public Class USNotifyService
    Inherits System.ServiceProcess.ServiceBase

#Region " Local Variables "

    ''' <summary>
    ''' SMTP host read from the hostname element; SendEmail assigns it to SmtpMail.SmtpServer before
    ''' each send.
    ''' </summary>
    Private MailServer As String
    ''' <summary>
    ''' Used in the From header, with the server name placed in front of it as the display name.
    ''' </summary>
    Private ReplyAddress As String
    Private SyncRecipients As String                                'Recipient list for timely sync reports
    Private StatusRecipients As String                              'Recipient list for Status Reports
    ''' <summary>
    ''' Set by CreateReports on every run and read by every report and XML writer, so those must
    ''' only run after CreateReports has connected.
    ''' </summary>
    Private Server As IUpdateServer
    ''' <summary>
    ''' Created anew on each CreateReports run and used only to obtain Server.
    ''' </summary>
    Private AdminProxy As AdminProxy
    ''' <summary>
    ''' Nothing here means DateTime.MinValue, and it stays that way if the history file is missing.
    ''' The first daily due time computed from it is then long past, so the report goes out on the
    ''' first tick.
    ''' </summary>
    Private LastDailyReport As DateTime = Nothing                   'Date that last Daily Status Report was sent 
    Private LastWeeklyReport As DateTime = Nothing                  'Date that last Weekly Status Report was sent
    ''' <summary>
    ''' In memory this is local time. GetLastCheckDate converts the stored value with ToLocalTime,
    ''' and CreateSyncReport and SaveLastCheckDate convert it back with ToUniversalTime.
    ''' </summary>
    Private LastSyncReport As DateTime = Nothing                    'Date that last Sync Report was sent - in sync report, datetime is always UTC for ease of compare
    ''' <summary>
    ''' Recomputed on each live run as the last daily report time plus one day; the report is due
    ''' when this is at or before now.
    ''' </summary>
    Private NextDailyCheck As DateTime = Nothing
    ''' <summary>
    ''' Recomputed on each live run as the last weekly report time plus seven days, with the same
    ''' at-or-before-now test.
    ''' </summary>
    Private NextWeeklyCheck As DateTime = Nothing
    Private ReportDailyStatus As Boolean                            'Indicates that a daily status report should be sent
    Private ReportWeeklyStatus As Boolean                           'Indicates that a weekly status report should be sent
    ''' <summary>
    ''' Gates only whether the sync mail is sent and its time saved; in live mode the sync query
    ''' itself still runs on every tick.
    ''' </summary>
    Private SendSyncReport As Boolean                               'Indicates a sync report should be sent at the completion of sync
    ''' <summary>
    ''' Also turns on writing the two XML files before each status mail, because SendEmail reads the
    ''' attachments from disk.
    ''' </summary>
    Private SendAttachments As Boolean                              'Indicates if update status xml attachments should be sent on status reports
    ''' <summary>
    ''' Server part of the database server name with any instance suffix removed; it names the
    ''' attachment files and appears in the mail sender.
    ''' </summary>
    Private wusServerName As String                                 'Name of the wss server

    ''' <summary>
    ''' Appended to the Program Files folder path, so the config lives in a subfolder there.
    ''' </summary>
    Private Const ConfigFilePath As String = "\Update Services Notifications\ServiceConfig.xml"
    ''' <summary>
    ''' Appended to the local application data folder of the account the service runs under.
    ''' </summary>
    Private Const HistoryFilePath As String = "\USNotifyCheckHistory.xml"
    ''' <summary>
    ''' Turned into Guids and passed to GetUpdateClassification to split these two classifications
    ''' from all others, in both report kinds.
    ''' </summary>
    Private Const CriticalUpdatesID As String = "e6cf1350-c01b-414d-a61f-263d14d133b4"    'From web.config
    Private Const SecurityUpdatesID As String = "0fa1201d-4330-4fa8-8ae9-b877473b6441"    'From web.config


    ''' <summary>
    ''' Selects the event log text CreateStatusReport writes; only the two status values are passed
    ''' to it.
    ''' </summary>
    Enum ReportType
        DailyStatus
        WeeklyStatus
        Sync
    End Enum

#End Region

#Region " Component Designer "

    Private components As System.ComponentModel.IContainer
    ''' <summary>
    ''' InitializeComponent sets it to fire every five minutes. LoadServiceConfiguration changes the
    ''' interval to one hour and restarts it.
    ''' </summary>
    Friend WithEvents Timer As System.Timers.Timer

    ''' <summary>
    ''' Only builds the timer and the service name; configuration and history are loaded in OnStart.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call.

    End Sub

    'UserService overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    ' The main entry point for the process
    <MTAThread()> _
    Shared Sub Main()
        ' ServiceBase.Run hands the instance to the service control manager and blocks until the
        ' service stops.
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase

        ' More than one NT Service may run within the same process. To add
        ' another service to this process, change the following line to 
        ' create a second service object.
        ServicesToRun = New System.ServiceProcess.ServiceBase () {New USNotifyService()}

        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub

#End Region

#Region " Service Control Manager entry points "

    ' OnStart: Put startup code here
    '  - Start threads, get inital data, etc.

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.Timer = New System.Timers.Timer
        CType(Me.Timer, System.ComponentModel.ISupportInitialize).BeginInit()
        '
        'Timer
        '
        Me.Timer.Enabled = True
        Me.Timer.Interval = 300000
        '
        'USNotifyService
        '
        Me.ServiceName = "USNotifyService"
        CType(Me.Timer, System.ComponentModel.ISupportInitialize).EndInit()

    End Sub


    ''' <summary>
    ''' Loads the configuration first, which also switches the timer to hourly, then the history
    ''' dates, then logs the values in effect. A config load that returns False still lets the
    ''' service start, with the timer on five minutes and the mail fields empty.
    ''' </summary>
    Protected Overrides Sub OnStart(ByVal args() As String)

        ' A missing file or a wrong version only logs this warning. An exception while reading
        ' ends the process through the End statement in LoadServiceConfiguration.
        If Not LoadServiceConfiguration() Then EventLog.WriteEntry("The service was unable to load configuration values. Ensure that ServiceConfig.xml has the correct values", EventLogEntryType.Warning, 1)
        GetLastCheckDate()
        EventLog.WriteEntry("The service started with the following configuration: " + _
        vbCrLf + "Server: " + MailServer + vbCrLf + "Reply address: " + ReplyAddress + _
        vbCrLf + "Send Sync report: " + SendSyncReport.ToString + _
        vbCrLf + "Recipients: " + SyncRecipients + _
        vbCrLf + "Send Daily Status report: " + ReportDailyStatus.ToString + _
        vbCrLf + "Send Weekly Status report: " + ReportWeeklyStatus.ToString + _
        vbCrLf + "Send Status report attachments: " + SendAttachments.ToString + _
        vbCrLf + "Recipients: " + StatusRecipients, _
        EventLogEntryType.Information, 1)
    End Sub

    ' OnStop: Put your de-initialization code here
    '  - Stop threads, set final data, etc.
    Protected Overrides Sub OnStop()
    End Sub

    ''' <summary>
    ''' Command 200 runs CreateReports in test mode, which sends a full sync report and a daily
    ''' status report without changing the saved dates; any other code is only logged. Custom
    ''' commands reach the service through the service controller with codes from 128 to 255.
    ''' </summary>
    Protected Overrides Sub OnCustomCommand(ByVal command As Integer)
        Select Case command
            Case 200
                CreateReports(True)
            Case Else
                EventLog.WriteEntry("The following unknown custom command was passed to the service: " + command.ToString, EventLogEntryType.Information, 2)
        End Select

    End Sub
#End Region

#Region " Configuration functions "


    ''' <summary>
    ''' Reads the config file as a fixed sequence of elements under the Service root and fills the
    ''' mail and report fields. It returns False for a missing file or a root Version other than 2.
    ''' Any exception, such as an element out of order or a value CBool cannot convert, is logged
    ''' and then ends the process. On success the timer is set to one hour and restarted, and this
    ''' happens on every call, including the calls from each report builder.
    ''' </summary>
    Function LoadServiceConfiguration() As Boolean
        Dim xmlreader As XmlTextReader = Nothing
        Dim ConfigExists As Boolean = False
        Dim Version As String

        Try
            'Load the config file
            ConfigExists = File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles) + ConfigFilePath)
            ' Returning here skips the timer change below, so the five-minute interval from
            ' InitializeComponent stays in effect.
            If Not ConfigExists Then
                System.Console.WriteLine("ServiceConfig.xml file does not exist. Terminiating the service")
                Return False
            End If

            xmlreader = New XmlTextReader(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles) + ConfigFilePath)

            With xmlreader
                'Move to the first element in the xml file
                .MoveToContent()

                ' GetAttribute returns Nothing when the root element has no Version attribute; the
                ' next check handles that case.
                Version = .GetAttribute("Version")

                If Version Is Nothing Then
                    WriteErrorEventLogMessage(New Exception("Invalid Configuration file: " + Version), "The version of the server configuration file being used is not compatible with this version of the service. Terminiating the service. ")
                    .Close()
                    Return False
                End If

                ' Only the exact value 2 passes; a value such as 2.0 or 3 is rejected.
                If Version.CompareTo("2") <> 0 Then
                    WriteErrorEventLogMessage(New Exception("Invalid Configuration file: " + Version), "The version of the server configuration file being used is not compatible with this version of the service. Terminiating the service.")
                    .Close()
                    Return False
                End If

                ' ReadStartElement throws if the next element has a different name, so the
                ' elements below must appear in the file in exactly this order.
                .ReadStartElement("Service")

                'Server settings
                .ReadStartElement("hostname")
                MailServer = .ReadString
                .ReadEndElement()

                .ReadStartElement("ReplyAddress")
                ReplyAddress = .ReadString
                .ReadEndElement()

                .ReadStartElement("SendSyncReport")
                ' CBool accepts text such as True or False; any other text throws, and the catch
                ' below handles it.
                SendSyncReport = CBool(.ReadString)
                .ReadEndElement()

                .ReadStartElement("SyncReportRecipients")
                SyncRecipients = .ReadString
                .ReadEndElement()

                .ReadStartElement("SendStatusReportDaily")
                ReportDailyStatus = CBool(.ReadString)
                .ReadEndElement()

                .ReadStartElement("SendStatusReportWeekly")
                ReportWeeklyStatus = CBool(.ReadString)
                .ReadEndElement()

                .ReadStartElement("SendStatusReportAttachments")
                SendAttachments = CBool(.ReadString)
                .ReadEndElement()

                .ReadStartElement("StatusReportRecipients")
                StatusRecipients = .ReadString
                .ReadEndElement()

                .Close()

            End With


            'Start the service timer
            Timer.Interval = 3600000    'service checks every hour
            ' Setting Interval on a running System.Timers.Timer restarts its count, so each reload
            ' pushes the next tick a full hour out.
            Timer.Start()

            Return True

        Catch ex As Exception
            WriteErrorEventLogMessage(ex, "Unable to load service configuration")
            If Not xmlreader Is Nothing Then xmlreader.Close()
            End
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Reads the three sent-report times from the history file in fixed order and converts each to
    ''' local time. When the file does not exist, it returns False and leaves the fields unchanged,
    ''' which is expected before any report has been saved. On an exception, fields read before the
    ''' failure keep their new values.
    ''' </summary>
    Function GetLastCheckDate() As Boolean
        Dim filepath As String
        Dim xmlreader As XmlTextReader = Nothing
        Dim FileExists As Boolean = False

        Try
            filepath = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) + HistoryFilePath

            FileExists = File.Exists(filepath)
            If Not FileExists Then
                ' this can happen if the service was just installed - log as information, but not an error
                EventLog.WriteEntry("The service was unable to load the date and time of the last check. If this is the 1st time the service has been run this is expected." + _
                "If this message occurs more than once, check to see that the server history file exists and has the appropriate permissions" + _
                vbCrLf + "expected file location:" + filepath, EventLogEntryType.Information, 1)
                Return False
            End If

            xmlreader = New XmlTextReader(filepath)

            With xmlreader
                'Move to the first element in the xml file
                .MoveToContent()

                .ReadStartElement("CheckHistory")

                .ReadStartElement("SyncReportLastSent")
                ' CType parses the text SaveLastCheckDate wrote. ToLocalTime then turns the stored
                ' UTC value back into local time; for example, a stored 14:00 reads back as 16:00
                ' on a machine two hours ahead of UTC.
                LastSyncReport = CType(.ReadString(), DateTime).ToLocalTime
                .ReadEndElement()

                .ReadStartElement("LastDailyStatusReportSent")
                LastDailyReport = CType(.ReadString(), DateTime).ToLocalTime
                .ReadEndElement()

                .ReadStartElement("LastWeeklyStatusReportSent")
                LastWeeklyReport = CType(.ReadString(), DateTime).ToLocalTime
                .ReadEndElement()

                .Close()

            End With

            Return True

        Catch ex As Exception
            WriteErrorEventLogMessage(ex, "Unable to load the last check dates from the history file at " + filepath + ". Check that the file exists and has the correct permissions")
            If Not xmlreader Is Nothing Then xmlreader.Close()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Rewrites the whole history file with all three times in UTC, so each save persists every
    ''' field, not only the one that changed. The root carries a LastChanged attribute in local
    ''' time. A failure is logged and ends the process.
    ''' </summary>
    Function SaveLastCheckDate() As Boolean
        Dim filepath As String
        Dim xmlwriter As XmlTextWriter = Nothing

        Try
            filepath = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) + HistoryFilePath

            ' Constructing the writer with a path creates the file or overwrites the previous one.
            xmlwriter = New XmlTextWriter(filepath, System.Text.Encoding.UTF8)

            With xmlwriter
                .Formatting = Formatting.Indented
                .WriteStartDocument(True)
                .WriteStartElement("CheckHistory")
                .WriteAttributeString("LastChanged", DateTime.Now.ToString)

                .WriteStartElement("SyncReportLastSent")
                ' ToUniversalTime treats the in-memory value as local time; GetLastCheckDate
                ' reverses the conversion with ToLocalTime.
                .WriteString(LastSyncReport.ToUniversalTime.ToString)
                .WriteEndElement()
                .WriteStartElement("LastDailyStatusReportSent")
                .WriteString(LastDailyReport.ToUniversalTime.ToString)
                .WriteEndElement()
                .WriteStartElement("LastWeeklyStatusReportSent")
                .WriteString(LastWeeklyReport.ToUniversalTime.ToString)
                .WriteEndElement()

                .WriteEndElement()
                .Close()
            End With
        Catch ex As Exception
            WriteErrorEventLogMessage(ex, "Unable to save settings and last check date. The service is terminating. Check that the security settings on the configuration file allow write access and that it is not in use.")
            If Not xmlwriter Is Nothing Then xmlwriter.Close()
            End
            Return False
        End Try
    End Function

#End Region

#Region " Event Log functions "

    ''' <summary>
    ''' Builds one Error entry from the message, the exception text and the text of each nested
    ''' InnerException in turn. Any failure while writing the entry is swallowed, so logging never
    ''' raises into the caller. The function has no Return, so it yields False.
    ''' </summary>
    Function WriteErrorEventLogMessage(ByVal ex As System.Exception, ByVal msg As String) As Boolean
        Dim ErrorLog As New Text.StringBuilder

        Try
            ErrorLog.Append(msg + vbCrLf + _
                "Details:" + ex.ToString + _
                vbCrLf)

            ' Reassigning the ByVal parameter moves one level down the chain per pass without
            ' affecting the caller's reference; the loop stops at the innermost exception.
            Do Until ex.InnerException Is Nothing
                ErrorLog.Append("The following InnerException reported: " + ex.InnerException.ToString)
                ex = ex.InnerException
            Loop

            EventLog.WriteEntry(ErrorLog.ToString, EventLogEntryType.Error)

        Catch exc As Exception

        End Try
    End Function

#End Region

#Region " Report Generation functions "

    ''' <summary>
    ''' Connects to the update server on every call. It then either sends test reports or, in live
    ''' mode, decides from the saved times which reports are due. Each sent report updates its own
    ''' timestamp and saves the history before the mail goes out. When attachments are enabled, they
    ''' are regenerated before each status mail that uses them. An exception is logged and ends the
    ''' run, skipping any report not yet reached.
    ''' </summary>
    Function CreateReports(ByVal TestOnly As Boolean) As Boolean
        Dim DailyStatus As New StringBuilder
        Dim Sync As New StringBuilder
        Dim WeeklyStatus As New StringBuilder
        Dim WriteWeeklyReport As Boolean = False
        Dim WriteSyncReport As Boolean = False

        Try

            AdminProxy = New AdminProxy
            Server = AdminProxy.GetUpdateServer
            ' The database server name may carry an instance after a backslash, and Split keeps
            ' only the part before it; for example, HOST\INST becomes HOST.
            wusServerName = Server.GetDatabaseConfiguration.ServerName()
            'Remove any instance info from the server name
            wusServerName = wusServerName.Split("\"c).GetValue(0).ToString

            If TestOnly Then
                'Create and send a sync report and daily status report with attachments. 
                'Do not write state to the stateholder file
                If CreateSyncReport(Sync, TestOnly) Then SendEmail("Update Services synchronization notification", Sync, SyncRecipients, False)
                ' In test mode the daily report is sent whether or not ReportDailyStatus is set.
                If CreateStatusReport(DailyStatus, ReportType.DailyStatus) Then
                    If SendAttachments = True Then
                        CreateComputerStatusXMLFile()
                        CreateUpdateStatusXMLFile()
                    End If
                    SendEmail("Update Services Status report", DailyStatus, StatusRecipients, SendAttachments)
                End If
                Return True
            Else
                'Live mode
                NextDailyCheck = LastDailyReport.Add(New TimeSpan(1, 0, 0, 0))
                ' Both due times derive from the loaded history. For example, a last weekly report
                ' at 08:00 on the 3rd gives a due time of 08:00 on the 10th, and the first tick at
                ' or after that sends it.
                NextWeeklyCheck = LastWeeklyReport.Add(New TimeSpan(7, 0, 0, 0))

                'Do the sync report first since we know it has pending information
                If CreateSyncReport(Sync, TestOnly) AndAlso SendSyncReport = True Then
                    ' Reached only when CreateSyncReport found new updates and SendSyncReport is
                    ' set. CreateSyncReport is evaluated first, so its query and event log entry
                    ' happen on every tick regardless of the flag. The time is saved before
                    ' sending, so the next query starts from now even if this send fails.
                    LastSyncReport = DateTime.Now
                    SaveLastCheckDate()
                    SendEmail("Update Services synchronization notification", Sync, SyncRecipients, False)
                End If
                ' Due when the next check time is at or before now, and only when daily reports
                ' are enabled. For example, a last report on Monday at 09:00 gives Tuesday 09:00.
                ' With hourly ticks the send lands at the first tick after that, and since the new
                ' base is the actual send time, sends can drift later by up to one interval per
                ' day.
                If ((DateTime.Compare(NextDailyCheck, DateTime.Now) < 0) Or (DateTime.Compare(NextDailyCheck, DateTime.Now) = 0)) And ReportDailyStatus = True Then
                    If CreateStatusReport(DailyStatus, ReportType.DailyStatus) Then
                        If SendAttachments = True Then
                            CreateComputerStatusXMLFile()
                            CreateUpdateStatusXMLFile()
                        End If
                        LastDailyReport = DateTime.Now
                        SaveLastCheckDate()
                        SendEmail("Update Services daily Status report", DailyStatus, StatusRecipients, SendAttachments)
                    End If
                End If

                ' Checked independently of the daily report, so on a day when both are due, two
                ' status mails go out and the attachment files are written twice.
                If ((DateTime.Compare(NextWeeklyCheck, DateTime.Now) < 0) Or (DateTime.Compare(NextWeeklyCheck, DateTime.Now) = 0)) And _
                ReportWeeklyStatus = True Then

                    If CreateStatusReport(WeeklyStatus, ReportType.WeeklyStatus) Then
                        If SendAttachments = True Then
                            CreateComputerStatusXMLFile()
                            CreateUpdateStatusXMLFile()
                        End If
                        LastWeeklyReport = DateTime.Now
                        SaveLastCheckDate()
                        SendEmail("Update Services weekly Status report", WeeklyStatus, StatusRecipients, SendAttachments)
                    End If
                End If
            End If
        Catch ex As Exception
            WriteErrorEventLogMessage(ex, "An error occured creating the reports")
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Reloads the configuration, then builds an HTML page into Body in three sections. The first
    ''' gives per-group counts of computers needing updates or with failures, the second gives
    ''' counts over the security set and all other updates, and the third shows the last and next
    ''' synchronization. Body is only appended to, so the caller passes an empty builder. On success
    ''' it writes an event log entry for the given frequency and returns True. Any exception is
    ''' logged and returns False, with Body partly filled.
    ''' </summary>
    Function CreateStatusReport(ByRef Body As StringBuilder, ByVal Frequency As ReportType) As Boolean
        Dim ComputerGroups As ComputerTargetGroupCollection
        Dim Summaries As UpdateSummaryCollection
        Dim syncinfo As ISynchronizationInfo
        Dim ComputersNeeded As Integer = 0
        Dim ComputersFailing As Integer = 0
        Dim SecurityUpdates As UpdateCollection
        Dim SecurityClassifications As UpdateClassificationCollection
        Dim NonSecurityUpdates As UpdateCollection
        Dim NonSecurityClassifications As UpdateClassificationCollection
        Try

            ' This reload also restarts the hourly timer, as on every LoadServiceConfiguration
            ' call.
            If Not LoadServiceConfiguration() Then
                EventLog.WriteEntry("A check was scheduled for  " + DateTime.Now.ToString + ", but no valid configuration could be loaded. Check the settings in ServiceConfig.xml.", EventLogEntryType.Warning, 1)
                Return False
            End If

            'Partial updates initiator
            ComputersNeeded = 0
            ComputersFailing = 0

            Body.Append("<html><head><meta http-equiv='Content-Language' content='en-us'>" + _
            "<meta http-equiv='Content-Type' content='text/html; charset=windows-1252'>" + _
            "<style><!--." + _
            "SectionHead { font-family: Tahoma; font-size: 8pt; color: #FFFFFF; font-weight: bold; margin: 4 5; background-color: #ABA483 }" + _
            ".SubTable    { font-family: Tahoma; font-size: 8pt; margin-left: 10; margin-right: 10 }" + _
            ".MainTable   { font-family: Tahoma; font-size: 8pt; border: 2px solid #ABA483 }" + _
            "--></style></head><body>" + vbCrLf)

            Body.AppendFormat("<table border='1' width='98%' id='MainTable' class='MainTable' style='border-collapse: collapse; border-width: 1px'>" + _
            " <tr><td class='SectionHead' nowrap align='left' valign='top'><p style='margin-left: 3px'>Status as of {0} {1}</td></tr>" + _
            "<tr><td style='border-bottom-style: none; border-bottom-width: medium'>This email summarizes the status of the Update Services Server named {2}.</td></tr>" + _
            "<tr><td style='border-top-style: none; border-top-width: medium'>&nbsp;</td></tr>" + _
            "<tr><td class='SectionHead' align='left' valign='top' nowrap><p style='margin-left: 3px'>Computer Status</td></tr>" + _
            "<tr><td>" + vbCrLf, DateTime.Now.ToLongDateString, DateTime.Now.ToShortTimeString, wusServerName)

            Body.Append("<table border='0' width='90%' id='ComputerStatus' class='SubTable' style='border-collapse: collapse'>" + vbCrLf)
            Body.Append("<tr><td nowrap><b>Computer Group</b></td><td nowrap><b><p align='right'>Computers needing updates</b></td><td nowrap><b><p align='right'>Computers with Errors</b></td></tr>" + vbCrLf)

            ' Fetched first; it is used after the two fixed group rows to list every other group.
            ComputerGroups = Server.GetComputerTargetGroups()

            'Get totals for Update Server

            Summaries = Server.GetComputerTargetGroup(ComputerTargetGroupId.AllComputers).GetTotalSummaryPerComputerTarget()
            ' Each summary is per computer. A computer counts as needing updates when downloaded
            ' plus not installed is above zero, and as failing when failed is above zero, so one
            ' computer can appear in both columns. For example, 0 downloaded, 2 not installed and
            ' 1 failed adds one to each column.
            Dim sum As IUpdateSummary

            'For Each computer in the group
            For Each sum In Summaries
                'if they are missing any reporting

                If sum.DownloadedCount + sum.NotInstalledCount > 0 Then ComputersNeeded += 1

                'if any are failing
                If sum.FailedCount > 0 Then ComputersFailing += 1
            Next

            Body.AppendFormat("<tr><td><P style='margin-left: 5px'>{0}</td><td><p align='right'>{1}</td><td><p align='right'>{2}</td></tr>" + vbCrLf, _
            "All Computers", ComputersNeeded, ComputersFailing)

            ' The two counters are reused for every row, so they are cleared after each row is
            ' written.
            ComputersNeeded = 0
            ComputersFailing = 0

            'Get totals for unassigned computers

            Summaries = Server.GetComputerTargetGroup(ComputerTargetGroupId.UnassignedComputers).GetTotalSummaryPerComputerTarget()

            'For Each computer in the group
            For Each sum In Summaries
                'if they are missing any reporting
                If sum.DownloadedCount + sum.NotInstalledCount > 0 Then ComputersNeeded += 1

                'if any are failing
                If sum.FailedCount > 0 Then ComputersFailing += 1
            Next

            Body.AppendFormat("<tr><td><P style='margin-left: 5px'>{0}</td><td><p align='right'>{1}</td><td><p align='right'>{2}</td></tr>" + vbCrLf, _
            "Unassigned Computers", ComputersNeeded, ComputersFailing)

            ComputersNeeded = 0
            ComputersFailing = 0


            'Get totals for each group

            With ComputerGroups

                Dim sum2 As IUpdateSummary
                Dim grp As IComputerTargetGroup
                For Each grp In ComputerGroups

                    ' The all-computers and unassigned groups already have rows above, so they are
                    ' skipped here; Or evaluates both comparisons, and both only read Id.
                    If Not (grp.Id.Equals(ComputerTargetGroupId.AllComputers) Or grp.Id.Equals(ComputerTargetGroupId.UnassignedComputers)) Then

                        Summaries = grp.GetTotalSummaryPerComputerTarget()

                        'For Each computer in the group
                        For Each sum2 In Summaries
                            'if they are missing any reporting
                            If sum2.DownloadedCount + sum2.NotInstalledCount > 0 Then ComputersNeeded += 1

                            'if any are failing
                            If sum2.FailedCount > 0 Then ComputersFailing += 1
                        Next

                        Body.AppendFormat("<tr><td><P style='margin-left: 5px'>{0}</td><td><p align='right'>{1}</td><td><p align='right'>{2}</td></tr>" + vbCrLf, _
                        grp.name(), ComputersNeeded, ComputersFailing)

                        ComputersNeeded = 0
                        ComputersFailing = 0

                    End If
                Next

                Body.Append("<tr><td>&nbsp;</td><td>&nbsp;</td></tr>" + _
                "</tr></table>" + vbCrLf)

            End With

            'Define the collection for security and critical updates and the collection of all other classifications

            SecurityClassifications = New UpdateClassificationCollection
            ' The two configured classifications form the security set. The other set starts from
            ' every classification on the server and has those two removed.
            SecurityClassifications.Add(Server.GetUpdateClassification(New Guid(CriticalUpdatesID)))
            SecurityClassifications.Add(Server.GetUpdateClassification(New Guid(SecurityUpdatesID)))

            NonSecurityClassifications = Server.GetUpdateClassifications(DateTime.MinValue, DateTime.MaxValue)
            NonSecurityClassifications.Remove(Server.GetUpdateClassification(New Guid(CriticalUpdatesID)))
            NonSecurityClassifications.Remove(Server.GetUpdateClassification(New Guid(SecurityUpdatesID)))

            ' Get all security update status from the server
            SecurityUpdates = Server.GetUpdates(ApprovedStates.NotApproved Or ApprovedStates.LatestRevisionApproved, DateTime.MinValue, DateTime.MaxValue, Nothing, SecurityClassifications)

            ' Get all nonsecurity update status from the server
            NonSecurityUpdates = Server.GetUpdates(ApprovedStates.NotApproved Or ApprovedStates.LatestRevisionApproved, DateTime.MinValue, DateTime.MaxValue, Nothing, NonSecurityClassifications)

            Body.Append("<tr><td class='SectionHead' nowrap align='left' valign='top'><p style='margin-left: 3px'>Update Status</td></tr><tr><td>" + vbCrLf)
            Body.Append("<table border='0' width='25%' id='UpdateStatus' class='SubTable' style='border-collapse: collapse'>" + vbCrLf)
            ComputersNeeded = 0
            ComputersFailing = 0

            'Critical and Security 
            Dim grp4 As Guid
            Dim sum4 As IUpdateSummary
            Dim upd4 As IUpdate
            ' This loop counts updates, not computers. For each update only the all-computers
            ' group's summary is read. The update adds one to Needed when any computer there has
            ' it downloaded or not installed, and one to errors when any failed. For example,
            ' three updates with not-installed counts 0, 4 and 1 give Needed 2.
            For Each upd4 In SecurityUpdates
                Summaries = upd4.GetSummaryPerComputerTargetGroup()
                For Each sum4 In Summaries
                    grp4 = sum4.ComputerTargetGroupId()
                    If grp4.Equals(ComputerTargetGroupId.AllComputers) Then
                        If sum4.FailedCount > 0 Then ComputersFailing += 1
                        If sum4.DownloadedCount + sum4.NotInstalledCount > 0 Then ComputersNeeded += 1
                    End If
                Next
            Next

            ' The first row shows the number of updates the query returned, which depends on the
            ' approval-state flags passed to GetUpdates.
            Body.AppendFormat("<tr><td nowrap>Security and Critical Updates Approved: </td><td><p align='right'>{0}</td></tr>" + vbCrLf, SecurityUpdates.Count)
            Body.AppendFormat("<tr><td nowrap>Security and Critical Updates Needed: </td><td><p align='right'>{0}</td></tr>" + vbCrLf, ComputersNeeded)
            Body.AppendFormat("<tr><td nowrap>Security and Critical Updates with errors: </td><td><p align='right'>{0}</td></tr>" + vbCrLf, ComputersFailing)
            Body.AppendFormat("<tr><td nowrap>&nbsp;</td><td>&nbsp;</td></tr>" + vbCrLf)

            'Non critical and security
            Dim grp5 As Guid
            Dim sum5 As IUpdateSummary
            Dim upd5 As IUpdate
            ComputersNeeded = 0
            ComputersFailing = 0
            For Each upd5 In NonSecurityUpdates
                Summaries = upd5.GetSummaryPerComputerTargetGroup()
                For Each sum5 In Summaries
                    grp5 = sum5.ComputerTargetGroupId()
                    If grp5.Equals(ComputerTargetGroupId.AllComputers) Then
                        If sum5.FailedCount > 0 Then ComputersFailing += 1
                        If sum5.DownloadedCount + sum5.NotInstalledCount > 0 Then ComputersNeeded += 1
                    End If
                Next
            Next

            Body.AppendFormat("<tr><td nowrap>Non-security and non-critical Updates Approved: </td><td><p align='right'>{0}</td></tr>" + vbCrLf, NonSecurityUpdates.Count)
            Body.AppendFormat("<tr><td nowrap>Non-security and non-critical Updates Needed: </td><td><p align='right'>{0}</td></tr>" + vbCrLf, ComputersNeeded)
            Body.AppendFormat("<tr><td nowrap>Non-security and non-critical Updates with errors: </td><td><p align='right'>{0}</td></tr>" + vbCrLf, ComputersFailing)
            Body.AppendFormat("<tr><td>&nbsp;</td><td>&nbsp;</td></tr>" + vbCrLf)

            Body.Append("</tr></table>")

            Body.Append("<tr><td class='SectionHead' nowrap align='left' valign='top'><p style='margin-left: 3px'>Synchronization Status</td></tr><tr><td>" + vbCrLf)
            Body.Append("<table border='0' width='25%' id='SyncStatus' class='SubTable' style='border-collapse: collapse'>" + vbCrLf)

            ' EndTime is converted with ToLocalTime for display.
            syncinfo = Server.GetSubscription().GetLastSynchronizationInfo()
            Body.AppendFormat("<tr><td nowrap>Last sync: </td><td>{0}</td></tr>" + vbCrLf, syncinfo.EndTime.ToLocalTime)
            Body.AppendFormat("<tr><td nowrap>Last sync result: </td><td>{0}</a></td></tr>" + vbCrLf, syncinfo.Result.ToString)

            ' A next synchronization time of DateTime.MinValue is shown as Manual; any other value
            ' is shown in local time.
            If Server.GetSubscription().GetNextSynchronizationTime.Equals(DateTime.MinValue) Then
                Body.Append("<tr><td nowrap>Next Sync: </td><td>Manual</td></tr>" + vbCrLf)
            Else
                Body.AppendFormat("<tr><td nowrap>Next Sync: </td><td>{0}</td></tr>" + vbCrLf, Server.GetSubscription().GetNextSynchronizationTime.ToLocalTime)
            End If

            Body.Append("<tr><td>&nbsp;</td><td>&nbsp;</td></tr>" + vbCrLf)

            ' Close out the tables
            Body.Append("</tr></table></table></body></html>" + vbCrLf)


            ' The next-check time in these entries is now plus one or seven days and feeds only
            ' the log text; CreateReports computes the real due time from the saved report time.
            Select Case Frequency
                Case ReportType.DailyStatus
                    EventLog.WriteEntry("A daily status report was generated at " + DateTime.Now.ToString + " and email was sent." + _
                    vbCrLf + _
                    "The last report was " + LastDailyReport.ToString + vbCrLf + _
                    "The next check is scheduled for " + DateTime.Now.Add(New TimeSpan(1, 0, 0, 0)).ToString, _
                    EventLogEntryType.Information, 4)
                Case ReportType.WeeklyStatus
                    EventLog.WriteEntry("A weekly status report was generated at " + DateTime.Now.ToString + " and email was sent." + _
                    vbCrLf + _
                    "The last report was " + LastWeeklyReport.ToString + vbCrLf + _
                    "The next check is scheduled for " + DateTime.Now.Add(New TimeSpan(7, 0, 0, 0)).ToString, _
                    EventLogEntryType.Information, 4)
                Case Else
                    EventLog.WriteEntry("A status report was generated at " + DateTime.Now.ToString + " and email was sent. The type of report is unknown", _
                    EventLogEntryType.Information, 4)
            End Select

            Return True

        Catch ex As Exception
            WriteErrorEventLogMessage(ex, "An error occured creating Status report")
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Reloads the configuration, queries updates in the security set and in all other
    ''' classifications, and builds an HTML alert. Each update is listed with its title, an optional
    ''' link, its severity and its description. With bIgnoreDates it takes every update up to now;
    ''' otherwise it takes only those from LastSyncReport onward. It returns False without touching
    ''' Body when both queries are empty, which tells CreateReports there is nothing to send.
    ''' </summary>
    Function CreateSyncReport(ByRef Body As StringBuilder, ByVal bIgnoreDates As Boolean) As Boolean
        Dim AdditionalURLs As Specialized.StringCollection
        Dim selectionCriteria As UpdateClassificationCollection
        Dim SecurityUpdates As UpdateCollection
        Dim NonSecurityUpdates As UpdateCollection
        Dim NonSecurityClassifications As UpdateClassificationCollection

        Try

            If Not LoadServiceConfiguration() Then
                EventLog.WriteEntry("A check was scheduled for  " + DateTime.Now.ToString + ", but no valid configuration could be loaded. Check the settings in ServiceConfig.xml.", EventLogEntryType.Warning, 1)
                Return False
            End If

            'Define the collection for sec and cirtical updates
            selectionCriteria = New UpdateClassificationCollection
            selectionCriteria.Add(Server.GetUpdateClassification(New Guid(CriticalUpdatesID)))
            selectionCriteria.Add(Server.GetUpdateClassification(New Guid(SecurityUpdatesID)))

            'Define the collection of all other classifications

            NonSecurityClassifications = Server.GetUpdateClassifications(DateTime.MinValue, DateTime.MaxValue)
            NonSecurityClassifications.Remove(Server.GetUpdateClassification(New Guid(CriticalUpdatesID)))
            NonSecurityClassifications.Remove(Server.GetUpdateClassification(New Guid(SecurityUpdatesID)))

            ' Find all updates that have been imported since the last check
            If bIgnoreDates Then

                ' Get all updated from the server
                SecurityUpdates = _
                Server.GetUpdates(ApprovedStates.Any, DateTime.MinValue, DateTime.Now.ToUniversalTime, Nothing, selectionCriteria)
                NonSecurityUpdates = _
                Server.GetUpdates(ApprovedStates.Any, DateTime.MinValue, DateTime.Now.ToUniversalTime, Nothing, NonSecurityClassifications)

            Else

                ' Get all updated from the server
                SecurityUpdates = _
                Server.GetUpdates(ApprovedStates.Any, LastSyncReport.ToUniversalTime, DateTime.MaxValue, Nothing, selectionCriteria)
                ' In the dated branch both queries start at the last sync report time in UTC. The
                ' security query has no upper bound, while the non-security query stops at now.
                NonSecurityUpdates = _
                Server.GetUpdates(ApprovedStates.Any, LastSyncReport.ToUniversalTime, DateTime.Now.ToUniversalTime, Nothing, NonSecurityClassifications)

            End If

            ' And evaluates both counts; the alert is built only if at least one set is non-empty.
            If SecurityUpdates.Count = 0 And NonSecurityUpdates.Count = 0 Then
                Return False
            End If

            ' The style block matches the status report. The heading below shows the total of both
            ' sets, for example 2 security and 5 other updates show 7, next to today's long date.
            Body.Append("<html><head><meta http-equiv='Content-Language' content='en-us'>" + _
            "<meta http-equiv='Content-Type' content='text/html; charset=windows-1252'>" + _
            "<style><!--." + _
            "SectionHead { font-family: Tahoma; font-size: 8pt; color: #FFFFFF; font-weight: bold; margin: 4 5; background-color: #ABA483 }" + _
            ".SubTable    { font-family: Tahoma; font-size: 8pt; margin-left: 10; margin-right: 10 }" + _
            ".MainTable   { font-family: Tahoma; font-size: 8pt; border: 2px solid #ABA483 }" + _
            "--></style></head><body>" + vbCrLf)


            ' Report update status
            Body.AppendFormat("<table border='1' width='98%' id='MainTable' class='MainTable' style='border-collapse: collapse; border-width: 1px'>" + _
            " <tr><td class='SectionHead' nowrap align='left' valign='top'><p style='margin-left: 3px'>New Update Alert</td></tr>" + _
            "<tr><td style='border-bottom-style: none; border-bottom-width: medium'><p style='margin-left: 5px'>The following {0} new updates have been synchronized since {1}.<br><br></td></tr>" + vbCrLf, _
            SecurityUpdates.Count + NonSecurityUpdates.Count, DateTime.Now.ToLongDateString)


            Dim update As IUpdate
            If SecurityUpdates.Count > 0 Then
                Body.Append("<tr><td class='SectionHead' nowrap align='left' valign='top'><p style='margin-left: 3px'>Critical and Security Updates</td>" + _
                "</tr><tr><td>" + vbCrLf)

                Body.Append("<table border='0' width='90%' id='CriticalUpdates' class='SubTable' style='border-collapse: collapse'>" + vbCrLf)

                For Each update In SecurityUpdates
                    'Web page locations
                    AdditionalURLs = update.AdditionalInformationUrls

                    ' Only the first additional-information URL becomes the title link; with none,
                    ' the title is plain bold text.
                    If AdditionalURLs.Count > 0 Then
                        Body.AppendFormat("<tr><td nowrap><b><a target='_blank 'href='{0}'>{1}</a></b></td></tr>" + vbCrLf, AdditionalURLs(0), update.Title)
                    Else
                        Body.AppendFormat("<tr><td nowrap><b>{0}</b></td></tr>" + vbCrLf, update.Title)
                    End If

                    ' Severity appears here only when it is set; the non-security list below
                    ' prints it unconditionally, so Unspecified can appear there.
                    If update.MsrcSeverity <> MsrcSeverity.Unspecified Then
                        Body.AppendFormat("<tr><td ><b>Severity: {0}</b></td></tr>" + vbCrLf, update.MsrcSeverity.ToString)
                    End If
                    Body.AppendFormat("<tr><td>{0}</td></tr>" + vbCrLf, update.Description)
                    Body.AppendFormat("<tr><td nowrap>&nbsp;</td></tr>" + vbCrLf)
                Next
                Body.Append("</table>" + vbCrLf)

            End If

            If NonSecurityUpdates.Count > 0 Then
                Body.Append("<tr><td class='SectionHead' nowrap align='left' valign='top'><p style='margin-left: 3px'>Non-critical and non-security Updates</td>" + _
                "</tr><tr><td>" + vbCrLf)

                Body.Append("<table border='0' width='90%' id='CriticalUpdates' class='SubTable' style='border-collapse: collapse'>" + vbCrLf)

                For Each update In NonSecurityUpdates
                    'Web page locations
                    AdditionalURLs = update.AdditionalInformationUrls

                    If AdditionalURLs.Count > 0 Then
                        Body.AppendFormat("<tr><td nowrap><b><a target='_blank 'href='{0}'>{1}</a></b></td></tr>" + vbCrLf, AdditionalURLs(0), update.Title)
                    Else
                        Body.AppendFormat("<tr><td nowrap><b>{0}</b></td></tr>" + vbCrLf, update.Title)
                    End If

                    Body.AppendFormat("<tr><td ><b>Severity: {0}</b></td></tr>" + vbCrLf, update.MsrcSeverity.ToString)
                    Body.AppendFormat("<tr><td>{0}</td></tr>" + vbCrLf, update.Description)
                    Body.AppendFormat("<tr><td nowrap>&nbsp;</td></tr>" + vbCrLf)
                Next
                Body.Append("</table>" + vbCrLf)
                Body.Append("<tr><td nowrap>&nbsp;</td></tr>" + vbCrLf)
            End If

            ' Close out the tables
            Body.Append("</table></body></html>" + vbCrLf)

            EventLog.WriteEntry("A sync alert was generated at " + DateTime.Now.ToString + " and email was sent." + _
            vbCrLf + _
            "The last sync alert was sent at " + LastSyncReport.ToString, _
            EventLogEntryType.Information, 4)

            Return True

        Catch ex As Exception
            WriteErrorEventLogMessage(ex, "An error occured sending email notification")
            Return False
        End Try
    End Function

#Region " Status Report Generating Functions "


    ''' <summary>
    ''' Writes one Computer element per computer in the all-computers group to a file named after
    ''' wusServerName in local application data, replacing any earlier file; SendEmail attaches it
    ''' from the same path. Each summary needs a further GetComputerTarget call to get the
    ''' computer's name and group. Errors are logged and the file may be left partial.
    ''' </summary>
    Function CreateComputerStatusXMLFile()
        ' Summary Reports

        Dim comp As IComputerTarget
        Dim xmlwriter As XmlTextWriter
        Dim sum As IUpdateSummary

        Try

            'Summary of Updates for each computer
            xmlwriter = New XmlTextWriter(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) + "\" + wusServerName + ".ComputerStatusSummary.xml", System.Text.Encoding.UTF8)
            xmlwriter.WriteStartDocument(True)
            xmlwriter.WriteComment("Computer Status for Update Services Server " + wusServerName + ". Created " + DateTime.Now.ToString)
            xmlwriter.WriteStartElement("ComputerStatus")

            For Each sum In Server.GetComputerTargetGroup(ComputerTargetGroupId.AllComputers).GetTotalSummaryPerComputerTarget()
                comp = Server.GetComputerTarget(sum.ComputerTargetId)

                With xmlwriter
                    .WriteStartElement("Computer")
                    .WriteAttributeString("Name", comp.FullDomainName)
                    .WriteAttributeString("Group", comp.GetComputerTargetGroup.Name)
                    .WriteAttributeString("InstalledUpdates", sum.InstalledCount)
                    ' Needed is downloaded plus not installed; for example, 1 and 3 give 4. The
                    ' integer counts are converted to strings implicitly by Visual Basic.
                    .WriteAttributeString("NeededUpdates", sum.DownloadedCount + sum.NotInstalledCount)
                    .WriteAttributeString("FailedUpdates", sum.FailedCount)
                    .WriteAttributeString("StatusUnknown", sum.UnknownCount)
                    .WriteEndElement()
                End With
            Next

            xmlwriter.WriteEndElement()
            xmlwriter.Close()

        Catch ex As Exception
            WriteErrorEventLogMessage(ex, "An error occured creating the computer status XML file")
            If Not xmlwriter Is Nothing Then xmlwriter.Close()
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Writes one Update element per update summarised for the all-computers group to a second file
    ''' named after wusServerName, which SendEmail attaches. Each element holds the title, the
    ''' classification and the per-state computer counts. Errors are logged and the file may be left
    ''' partial.
    ''' </summary>
    Function CreateUpdateStatusXMLFile()
        ' Summary Reports
        Dim uuid As UpdateRevisionId = New UpdateRevisionId
        Dim upd As IUpdate
        Dim uas As IUpdateSummary
        Dim xmlwriter As XmlTextWriter

        Try


            'Summary of Updates

            xmlwriter = New XmlTextWriter(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) + "\" + wusServerName + ".UpdateStatusSummary.xml", System.Text.Encoding.UTF8)
            xmlwriter.WriteStartDocument(True)
            xmlwriter.WriteComment("Update Status for Update Services Server " + wusServerName + ". Created " + DateTime.Now.ToString)
            xmlwriter.WriteStartElement("UpdateStatus")

            For Each uas In Server.GetComputerTargetGroup(ComputerTargetGroupId.AllComputers).GetSummaryPerUpdate()
                ' One UpdateRevisionId object is reused; only its UpdateId is changed before each
                ' GetUpdate lookup.
                uuid.UpdateId = uas.UpdateId
                upd = Server.GetUpdate(uuid)

                With xmlwriter
                    .WriteStartElement("Update")
                    .WriteAttributeString("Title", upd.Title)
                    .WriteAttributeString("Classification", upd.UpdateClassificationTitle)
                    .WriteAttributeString("Installed", uas.InstalledCount)
                    .WriteAttributeString("Needed", uas.DownloadedCount + uas.NotInstalledCount)
                    .WriteAttributeString("NotNeeded", uas.NotApplicableCount)
                    .WriteAttributeString("Unknown", uas.UnknownCount)
                    .WriteAttributeString("Failed", uas.FailedCount)
                    .WriteEndElement()
                End With
            Next

            xmlwriter.WriteEndElement()
            xmlwriter.Close()

        Catch ex As Exception
            WriteErrorEventLogMessage(ex, "An error Creating the Update Status XML File")
            If Not xmlwriter Is Nothing Then xmlwriter.Close()
        End Try

    End Function

#End Region

#End Region

#Region " timer and Send Email functions "

    ' Service Timer elapse method
    Private Sub Timer_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles Timer.Elapsed
        ' Each tick runs a live report cycle; System.Timers.Timer raises Elapsed on a thread-pool
        ' thread.
        CreateReports(False)
    End Sub

    ' Send the email message
    Private Function SendEmail(ByVal Subject As String, ByRef Body As StringBuilder, ByVal MailTo As String, ByVal bAttachments As Boolean) As Boolean
        ' Sends Body as an HTML mail through the configured SMTP server and can attach the two
        ' status XML files read from local application data. Any send failure is logged and
        ' returns False.
        Dim Email As System.Web.Mail.MailMessage

        Try

            Email = New System.Web.Mail.MailMessage
            ' SmtpServer is a shared setting of SmtpMail, so it is set from the current
            ' configuration before every send.
            SmtpMail.SmtpServer = MailServer

            If bAttachments Then
                ' Attachment errors are caught here so the mail still goes out; if the first file
                ' fails, the second is not added.
                Try
                    Email.Attachments.Add(New MailAttachment(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) + "\" + wusServerName + ".ComputerStatusSummary.xml"))
                    Email.Attachments.Add(New MailAttachment(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) + "\" + wusServerName + ".UpdateStatusSummary.xml"))
                Catch ex As Exception
                    WriteErrorEventLogMessage(ex, "An error occured while trying to add status report attachments to the email")
                End Try
            End If

            With Email
                .To = MailTo
                ' The server name becomes the display name in front of the reply address, for
                ' example HOST<reply address>.
                .From = wusServerName + "<" + ReplyAddress + ">"
                .BodyFormat = MailFormat.Html
                .Body = Body.ToString
                .Subject = Subject
            End With

            SmtpMail.Send(Email)

            Return True

        Catch ex As Exception
            WriteErrorEventLogMessage(ex, "An error occured sending email")
            Return False
        End Try
    End Function

#End Region

End Class
