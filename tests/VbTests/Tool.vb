Imports System.Diagnostics

''' <summary>
''' Runs a part's program the way the README starts it: with mono, in a folder of its own, against a
''' copy of the sample update-server data file kept in that folder.
''' </summary>
Public Module Tool
    Public ReadOnly Root As String = FindRoot()

    Private Function FindRoot() As String
        Dim dir As String = AppDomain.CurrentDomain.BaseDirectory
        Do Until File.Exists(Path.Combine(dir, "WsusTools.slnx"))
            dir = Path.GetDirectoryName(dir.TrimEnd("/"c))
        Loop
        Return dir
    End Function

    Public Function NewFolder() As String
        Dim dir As String = Path.Combine(Path.GetTempPath(), "wsus-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        File.Copy(Path.Combine(Root, "stubs", "UpdateServer.sample.xml"), DataFile(dir))
        Return dir
    End Function

    Public Function DataFile(ByVal dir As String) As String
        Return Path.Combine(dir, "data.xml")
    End Function

    ''' <summary>The settings the README starts every program with, pointed into the test's folder.</summary>
    Public Function Settings(ByVal dir As String) As Dictionary(Of String, String)
        Return New Dictionary(Of String, String) From {
            {"UPDATESERVER_DATA", DataFile(dir)}, {"MONO_IOMAP", "all"}, {"LANG", "C.UTF-8"},
            {"XDG_DATA_HOME", dir}, {"MONO_EVENTLOG_TYPE", "local:" & Path.Combine(dir, "events")}}
    End Function

    ''' <summary>Where a part's program, or a stand-in's for a folder under stubs/, is built.</summary>
    Public Function Program(ByVal part As String, ByVal exe As String) As String
        Dim config As String = New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory.TrimEnd("/"c)).Parent.Name
        Dim folder As String = Path.Combine(Root, part)
        If Directory.Exists(Path.Combine(folder, "src")) Then folder = Path.Combine(folder, "src")
        Return Path.Combine(folder, "bin", config, "net48", exe)
    End Function

    ''' <summary>Starts a part's program in the given folder.</summary>
    Public Function Start(ByVal dir As String, ByVal part As String, ByVal exe As String, Optional ByVal args As String = "") As Process
        Dim psi As New ProcessStartInfo("mono", """" & Program(part, exe) & """ " & args)
        psi.WorkingDirectory = dir
        psi.UseShellExecute = False
        psi.RedirectStandardOutput = True
        psi.RedirectStandardInput = True
        For Each setting In Settings(dir)
            psi.EnvironmentVariables(setting.Key) = setting.Value
        Next
        Return Process.Start(psi)
    End Function

    Public Function Run(ByVal dir As String, ByVal part As String, ByVal exe As String, Optional ByVal args As String = "", Optional ByVal input As String = "") As String
        Using p As Process = Start(dir, part, exe, args)
            p.StandardInput.Write(input)
            p.StandardInput.Close()
            Dim output As String = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return output
        End Using
    End Function

    ''' <summary>The one file in the folder whose name fits the pattern.</summary>
    Public Function Output(ByVal dir As String, ByVal pattern As String) As String
        Return Directory.GetFiles(dir, pattern).Single()
    End Function
End Module
