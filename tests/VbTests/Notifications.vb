Imports System.Diagnostics
Imports System.Net.Sockets

''' <summary>
''' The SMTP server the notification parts mail through: python3-aiosmtpd on 127.0.0.1:25, writing each
''' message into a maildir, started as the README starts it (lines longer than RFC 5321's limit accepted).
''' </summary>
Public Class MailServer
    Implements IDisposable

    Private ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "wsus-mail-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly Server As Process

    Public Sub New()
        Server = Process.Start(New ProcessStartInfo("sh", Path.Combine(Root, "smtpd.sh") & " " & Folder) With {.UseShellExecute = False})
        For i As Integer = 1 To 100
            Try
                Using client As New TcpClient("127.0.0.1", 25)
                    Return
                End Using
            Catch ex As SocketException
                Threading.Thread.Sleep(100)
            End Try
        Next
    End Sub

    ''' <summary>The messages received since the last call, oldest first.</summary>
    Public Function TakeMessages() As List(Of String)
        Dim files = If(Directory.Exists(Path.Combine(Folder, "new")), Directory.GetFiles(Path.Combine(Folder, "new")), New String() {})
        Dim messages = files.OrderBy(Function(f) File.GetLastWriteTimeUtc(f)).ThenBy(Function(f) f).Select(Function(f) File.ReadAllText(f)).ToList()
        For Each f In files
            File.Delete(f)
        Next
        Return messages
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Server.Kill()
        Server.WaitForExit()
    End Sub
End Class

''' <summary>The tests that use the shared hosts: the mail server, the display and the directory server.</summary>
<CollectionDefinition("Hosts")>
Public Class HostsCollection
    Implements ICollectionFixture(Of MailServer), ICollectionFixture(Of Desktop), ICollectionFixture(Of DirectoryServer)
End Class

''' <summary>The notification settings file, where both notification parts look for it on Mono.</summary>
Public Module ServiceConfig
    Public ReadOnly ConfigFile As String = "/Update Services Notifications/ServiceConfig.xml"

    ''' <summary>Sets this test's settings in this process, for the part's class run here and the programs it starts.</summary>
    Public Sub UseSettings(ByVal dir As String)
        For Each setting In Settings(dir)
            Environment.SetEnvironmentVariable(setting.Key, setting.Value)
        Next
    End Sub

    Public Sub WriteConfig(Optional ByVal version As String = "2", Optional ByVal daily As Boolean = True, Optional ByVal weekly As Boolean = True, Optional ByVal sync As Boolean = True)
        Directory.CreateDirectory(Path.GetDirectoryName(ConfigFile))
        File.WriteAllText(ConfigFile, "<Service Version=""" & version & """><hostname>localhost</hostname><ReplyAddress>wsus@contoso.com</ReplyAddress>" &
            "<SendSyncReport>" & sync & "</SendSyncReport><SyncReportRecipients>admins@contoso.com</SyncReportRecipients>" &
            "<SendStatusReportDaily>" & daily & "</SendStatusReportDaily><SendStatusReportWeekly>" & weekly & "</SendStatusReportWeekly>" &
            "<SendStatusReportAttachments>True</SendStatusReportAttachments><StatusReportRecipients>boss@contoso.com</StatusReportRecipients></Service>")
    End Sub

    Public Function Subject(ByVal message As String) As String
        Return message.Split({vbLf}, StringSplitOptions.None).First(Function(l) l.StartsWith("Subject: ")).Substring(9).Trim()
    End Function

    ''' <summary>Every event log entry written in the test's folder.</summary>
    Public Function EventLogText(ByVal dir As String) As String
        Dim folder As String = Path.Combine(dir, "events", "Application")
        Return If(Directory.Exists(folder), String.Join(vbLf, Directory.GetFiles(folder, "*.log").Select(Function(f) File.ReadAllText(f))), "")
    End Function
End Module
