using System;
using System.Diagnostics;
using System.IO;
using System.Linq;

namespace CsTests
{
    /// <summary>
    /// Runs a part's program the way the README starts it: with mono, in a folder of its own, against a
    /// copy of the sample update-server data file kept in that folder.
    /// </summary>
    static class Tool
    {
        public static readonly string Root = FindRoot();

        static string FindRoot()
        {
            string dir = AppDomain.CurrentDomain.BaseDirectory;
            while (!File.Exists(Path.Combine(dir, "WsusTools.slnx"))) dir = Path.GetDirectoryName(dir.TrimEnd('/'));
            return dir;
        }

        public static string NewFolder()
        {
            string dir = Path.Combine(Path.GetTempPath(), "wsus-" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(dir);
            File.Copy(Path.Combine(Root, "stubs", "UpdateServer.sample.xml"), DataFile(dir));
            return dir;
        }

        public static string DataFile(string dir) { return Path.Combine(dir, "data.xml"); }

        public static string Run(string dir, string part, string exe, string args = "", string input = "")
        {
            string config = new DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory.TrimEnd('/')).Parent.Name;
            var psi = new ProcessStartInfo("mono", "\"" + Path.Combine(Root, part, "src", "bin", config, "net48", exe) + "\" " + args);
            psi.WorkingDirectory = dir;
            psi.UseShellExecute = false;
            psi.RedirectStandardOutput = true;
            psi.RedirectStandardInput = true;
            psi.EnvironmentVariables["UPDATESERVER_DATA"] = DataFile(dir);
            psi.EnvironmentVariables["MONO_IOMAP"] = "all";
            psi.EnvironmentVariables["LANG"] = "C.UTF-8";
            using (Process p = Process.Start(psi))
            {
                p.StandardInput.Write(input);
                p.StandardInput.Close();
                string output = p.StandardOutput.ReadToEnd();
                p.WaitForExit();
                return output;
            }
        }

        /// <summary>The one file in the folder whose name fits the pattern.</summary>
        public static string Output(string dir, string pattern) { return Directory.GetFiles(dir, pattern).Single(); }
    }
}
