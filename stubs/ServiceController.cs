// Stand-in for Windows' service control manager (System.ServiceProcess.ServiceController), which Mono does not
// implement; here a service is an exe in the updater's folder that mono-service runs. It is running while
// mono-service's lock file for it (the temp folder, <name>.exe.lock) names a live process; Stop ends that
// process with SIGTERM, so the service's OnStop runs; Start runs mono-service on <name>.exe.
using System.ComponentModel;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Threading;

namespace System.ServiceProcess
{
    public enum ServiceControllerStatus { Stopped = 1, Running = 4 }

    public class ServiceController : Component
    {
        private static readonly string Cartella = Path.GetDirectoryName(typeof(ServiceController).Assembly.Location);

        /// <summary>Throws when no such service is installed, that is when its exe is not in the folder.</summary>
        public ServiceController(string name)
        {
            if (!File.Exists(Path.Combine(Cartella, name + ".exe")))
            {
                throw new InvalidOperationException("Service " + name + " was not found on this computer.");
            }
            ServiceName = name;
            Refresh();
        }

        public string ServiceName { get; }

        public ServiceControllerStatus Status { get; private set; }

        public static ServiceController[] GetServices()
        {
            return Directory.GetFiles(Cartella, "*.exe").Select(f => new ServiceController(Path.GetFileNameWithoutExtension(f))).ToArray();
        }

        public static ServiceController[] GetServices(string machineName)
        {
            if (machineName != "." && !string.Equals(machineName, Environment.MachineName, StringComparison.OrdinalIgnoreCase))
            {
                throw new InvalidOperationException("Cannot open the service control manager on computer " + machineName + ".");
            }
            return GetServices();
        }

        /// <summary>The process mono-service runs the service in, or 0 when it does not run.</summary>
        private int Processo()
        {
            string fileLock = Path.Combine(Path.GetTempPath(), ServiceName + ".exe.lock");
            int pid;
            if (File.Exists(fileLock) && int.TryParse(File.ReadAllText(fileLock).Trim(), out pid) && Directory.Exists("/proc/" + pid))
            {
                return pid;
            }
            return 0;
        }

        public void Refresh()
        {
            Status = Processo() != 0 ? ServiceControllerStatus.Running : ServiceControllerStatus.Stopped;
        }

        public void Stop()
        {
            int pid = Processo();
            if (pid == 0)
            {
                throw new InvalidOperationException("Service " + ServiceName + " is not running.");
            }
            Process.Start("kill", "-TERM " + pid).WaitForExit();
        }

        /// <summary>Returns once the service runs; throws when it does not within 30 seconds.</summary>
        public void Start()
        {
            Process.Start("mono-service", "-d:" + Cartella + " " + Path.Combine(Cartella, ServiceName + ".exe")).WaitForExit();
            for (int attesa = 0; Processo() == 0; attesa += 100)
            {
                if (attesa >= 30000)
                {
                    throw new InvalidOperationException("Cannot start service " + ServiceName + ".");
                }
                Thread.Sleep(100);
            }
            Refresh();
        }

        public void Close()
        {
            Dispose();
        }
    }
}
