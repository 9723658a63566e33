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

    Public Function Run(ByVal dir As String, ByVal part As String, ByVal exe As String, Optional ByVal args As String = "", Optional ByVal input As String = "") As String
        Dim config As String = New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory.TrimEnd("/"c)).Parent.Name
        Dim psi As New ProcessStartInfo("mono", """" & Path.Combine(Root, part, "src", "bin", config, "net48", exe) & """ " & args)
        psi.WorkingDirectory = dir
        psi.UseShellExecute = False
        psi.RedirectStandardOutput = True
        psi.RedirectStandardInput = True
        psi.EnvironmentVariables("UPDATESERVER_DATA") = DataFile(dir)
        psi.EnvironmentVariables("MONO_IOMAP") = "all"
        psi.EnvironmentVariables("LANG") = "C.UTF-8"
        Using p As Process = Process.Start(psi)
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
