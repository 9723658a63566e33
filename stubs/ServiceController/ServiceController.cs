// STAND-IN for System.ServiceProcess.ServiceController (Mono's throws NotImplementedException from every member).
// It reaches the services that the Service Control Manager stand-in (stubs/ServiceHost) installs and runs:
// Start launches ServiceHost.exe from the program's folder, the other members talk to the running host.
using System.ComponentModel;
using System.Diagnostics;
using System.IO;
using System.Threading;
using Host = ServiceHost.ServiceHostProgram;

namespace System.ServiceProcess
{
    public enum ServiceControllerStatus { Stopped = 1, Running = 4 }

    public class ServiceController : Component
    {
        public string ServiceName { get; set; }

        public ServiceControllerStatus Status
        {
            get { return Host.Send(ServiceName, "status") == "Running" ? ServiceControllerStatus.Running : ServiceControllerStatus.Stopped; }
        }

        public void Start()
        {
            if (!File.Exists(Host.ServiceFile(ServiceName)))
                throw new InvalidOperationException("Service " + ServiceName + " was not found on this computer.");
            string host = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ServiceHost.exe");
            Process.Start(new ProcessStartInfo("mono", "\"" + host + "\" start " + ServiceName) { UseShellExecute = false });
        }

        public void WaitForStatus(ServiceControllerStatus desiredStatus, TimeSpan timeout)
        {
            DateTime end = DateTime.Now + timeout;
            while (Status != desiredStatus)
            {
                if (DateTime.Now > end) throw new TimeoutException("Time out has expired and the operation has not been completed.");
                Thread.Sleep(250);
            }
        }

        public void ExecuteCommand(int command)
        {
            if (Host.Send(ServiceName, "command " + command) == null)
                throw new InvalidOperationException("Cannot control " + ServiceName + " service: it is not running.");
        }
    }
}
