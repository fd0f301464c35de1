// Stand-in for the Windows service manager: each service is a file named as the service in the folder
// SERVICES_DIR (default "services"); its first line is the status, each later line a change it went through.
using System.IO;
using System.Threading;

namespace System.ServiceProcess {
    public enum ServiceControllerStatus { Stopped = 1, StartPending, StopPending, Running, ContinuePending, PausePending, Paused }

    public class TimeoutException : SystemException {
        public TimeoutException(string message) : base(message) { }
    }

    public class ServiceController {
        private readonly string name, path;

        public ServiceController(string name) {
            this.name = name;
            path = Path.Combine(Environment.GetEnvironmentVariable("SERVICES_DIR") ?? "services", name);
        }

        private string[] Read() {
            if (!File.Exists(path)) throw new InvalidOperationException("Cannot open " + name + " service on computer '.'.");
            return File.ReadAllLines(path);
        }

        private void Change(ServiceControllerStatus to, string error) {
            string[] lines = Read();
            if (lines[0] == to.ToString()) throw new InvalidOperationException(error);
            lines[0] = to.ToString();
            // The status jumps straight to the target, with no StartPending or StopPending step as
            // under the Windows service manager, and the new status is also appended as a history
            // line.
            File.WriteAllText(path, string.Join("\n", lines) + "\n" + to + "\n");
        }

        public void Stop() {
            Change(ServiceControllerStatus.Stopped, "Cannot stop " + name + " service on computer '.'.");
        }

        public void Start() {
            Change(ServiceControllerStatus.Running, "Cannot start service " + name + " on computer '.'.");
        }

        public void WaitForStatus(ServiceControllerStatus desiredStatus, TimeSpan timeout) {
            DateTime end = DateTime.Now + timeout;
            while (Read()[0] != desiredStatus.ToString()) {
                if (DateTime.Now >= end) throw new TimeoutException("Time out has expired and the operation has not been completed.");
                Thread.Sleep(250);
            }
        }
    }
}
