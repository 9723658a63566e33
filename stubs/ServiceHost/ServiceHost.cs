// STAND-IN for the Windows Service Control Manager, which these machines lack (mono-service cannot deliver
// custom commands). It installs a service program, hosts its ServiceBase class the way the SCM does
// (OnStart with the start arguments, then OnCustomCommand(n) and OnStop when told) and takes those orders on a
// loopback TCP port that it writes beside the registration, under LocalApplicationData/ServiceHost.
//   mono ServiceHost.exe install SERVICE.exe      registers the service under its ServiceName
//   mono ServiceHost.exe start NAME [ARGS...]     runs the service in this process until it is stopped
//   mono ServiceHost.exe command NAME N | stop NAME | status NAME
using System;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Reflection;
using System.ServiceProcess;

namespace ServiceHost
{
    public static class ServiceHostProgram
    {
        public static string Folder
        {
            get { return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "ServiceHost"); }
        }
        public static string ServiceFile(string name) { return Path.Combine(Folder, name + ".service"); }
        public static string PortFile(string name) { return Path.Combine(Folder, name + ".port"); }

        /// <summary>Sends one order to a running service's host and returns its answer; null when none runs.</summary>
        public static string Send(string name, string order)
        {
            try
            {
                using (TcpClient client = new TcpClient())
                {
                    client.Connect(IPAddress.Loopback, int.Parse(File.ReadAllText(PortFile(name))));
                    NetworkStream stream = client.GetStream();
                    StreamWriter writer = new StreamWriter(stream) { AutoFlush = true };
                    writer.WriteLine(order);
                    return new StreamReader(stream).ReadLine();
                }
            }
            catch (IOException) { return null; }
            catch (SocketException) { return null; }
        }

        private static ServiceBase Create(string exe)
        {
            Type type = Assembly.LoadFrom(exe).GetTypes().First(t => t.IsSubclassOf(typeof(ServiceBase)));
            return (ServiceBase)Activator.CreateInstance(type);
        }

        private static void Call(ServiceBase service, string method, params object[] args)
        {
            typeof(ServiceBase).GetMethod(method, BindingFlags.Instance | BindingFlags.NonPublic).Invoke(service, args);
        }

        public static int Main(string[] args)
        {
            if (args.Length == 2 && args[0] == "install")
            {
                string exe = Path.GetFullPath(args[1]);
                string name = Create(exe).ServiceName;
                Directory.CreateDirectory(Folder);
                File.WriteAllText(ServiceFile(name), exe);
                Console.WriteLine("Installed service {0}", name);
                return 0;
            }
            if (args.Length >= 2 && args[0] == "start") return Run(args[1], args.Skip(2).ToArray());
            if (args.Length == 3 && args[0] == "command") { Console.WriteLine(Send(args[1], "command " + args[2]) ?? "not running"); return 0; }
            if (args.Length == 2 && (args[0] == "stop" || args[0] == "status")) { Console.WriteLine(Send(args[1], args[0]) ?? "not running"); return 0; }
            Console.WriteLine("Usage: ServiceHost.exe install SERVICE.exe | start NAME [ARGS...] | command NAME N | stop NAME | status NAME");
            return 1;
        }

        private static int Run(string name, string[] startArgs)
        {
            if (!File.Exists(ServiceFile(name))) { Console.WriteLine("The service {0} is not installed.", name); return 1; }
            if (Send(name, "status") != null) { Console.WriteLine("The service {0} is already running.", name); return 1; }
            ServiceBase service = Create(File.ReadAllText(ServiceFile(name)));
            Call(service, "OnStart", new object[] { startArgs });
            TcpListener listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            File.WriteAllText(PortFile(name), ((IPEndPoint)listener.LocalEndpoint).Port.ToString());
            Console.WriteLine("Service {0} is running.", name);
            try
            {
                while (true)
                {
                    using (TcpClient client = listener.AcceptTcpClient())
                    {
                        NetworkStream stream = client.GetStream();
                        string[] order = (new StreamReader(stream).ReadLine() ?? "").Split(' ');
                        StreamWriter writer = new StreamWriter(stream) { AutoFlush = true };
                        if (order[0] == "command")
                            Call(service, "OnCustomCommand", int.Parse(order[1]));
                        else if (order[0] == "stop")
                            Call(service, "OnStop");
                        writer.WriteLine(order[0] == "stop" ? "Stopped" : "Running");
                        if (order[0] == "stop") return 0;
                    }
                }
            }
            finally
            {
                listener.Stop();
                File.Delete(PortFile(name));
            }
        }
    }
}
