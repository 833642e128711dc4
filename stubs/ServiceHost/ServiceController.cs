// Stand-in for the Windows service control manager's client side: Mono's ServiceController
// throws NotImplementedException. Only the members the panel calls. It talks to the service
// host (Host.cs) from another process through the folder that SERVICE_CONTROL names (default:
// servicecontrol in the temp folder): NAME.pid while the service runs, NAME.commands for the
// custom commands.
using System.IO;
using System.Threading;

namespace System.ServiceProcess
{
    public enum ServiceControllerStatus
    {
        Stopped = 1,
        StartPending = 2,
        StopPending = 3,
        Running = 4,
        ContinuePending = 5,
        PausePending = 6,
        Paused = 7
    }

    public class ServiceController
    {
        private ServiceControllerStatus? status;

        public string ServiceName { get; set; }

        public ServiceControllerStatus Status
        {
            get
            {
                if (status == null)
                    status = Running(ServiceName) ? ServiceControllerStatus.Running : ServiceControllerStatus.Stopped;
                return status.Value;
            }
        }

        public void Refresh()
        {
            status = null;
        }

        public void ExecuteCommand(int command)
        {
            if (!Running(ServiceName))
                throw new InvalidOperationException("Cannot control " + ServiceName + " service.");
            byte[] line = System.Text.Encoding.ASCII.GetBytes(command + "\n");
            using (var file = new FileStream(PathOf(ServiceName, ".commands"), FileMode.Append, FileAccess.Write, FileShare.ReadWrite))
                file.Write(line, 0, line.Length);
        }

        public void WaitForStatus(ServiceControllerStatus desired)
        {
            for (Refresh(); Status != desired; Refresh())
                Thread.Sleep(250);
        }

        internal static string PathOf(string serviceName, string extension)
        {
            string folder = Environment.GetEnvironmentVariable("SERVICE_CONTROL") ?? Path.Combine(Path.GetTempPath(), "servicecontrol");
            Directory.CreateDirectory(folder);
            return Path.Combine(folder, serviceName + extension);
        }

        private static bool Running(string serviceName)
        {
            string pid = PathOf(serviceName, ".pid");
            return File.Exists(pid) && Directory.Exists("/proc/" + File.ReadAllText(pid).Trim());
        }
    }
}
