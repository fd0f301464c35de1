/*
 * Restarts a Windows service by stopping it, waiting for Stopped, then starting it and waiting for
 * Running. Both waits share one 60-second budget, and errors are written to the console.
 */
using System;
using System.ServiceProcess;

namespace restartcassini {
    class Program {
        static void Main(string[] args) {
            string cassiniName = "Ultidev Cassini Web Server for ASP.Net 2.0";
            int intTimeout = 60000;
            int stopTicks = 0;
            int startTicks = 0;
            TimeSpan tsTimeout;

            ServiceController scCassini = new ServiceController(cassiniName);
            try {
                stopTicks = Environment.TickCount;
                tsTimeout = TimeSpan.FromMilliseconds(intTimeout);
                wLog("Stopping...");
                scCassini.Stop();
                wLog("Waiting for Stop...");
                scCassini.WaitForStatus(ServiceControllerStatus.Stopped, tsTimeout);
            } catch (Exception e) {
                // A stop failure is only logged, so the start phase still runs.
                wLog(e.Message);
            }

            try {
                startTicks = Environment.TickCount;
                // The start wait gets whatever the stop phase left: if stopping took 15000 ms, the
                // start waits at most 45000 ms.
                tsTimeout = TimeSpan.FromMilliseconds(intTimeout - (startTicks - stopTicks));
                wLog("Starting...");
                scCassini.Start();
                wLog("Waiting for Start");
                scCassini.WaitForStatus(ServiceControllerStatus.Running, tsTimeout);
            } catch (Exception e) {
                wLog(e.Message);
                // Only a start-phase failure sets a nonzero exit code.
                Environment.ExitCode = 1;
            }
        }

        private static void wLog(string s) { Console.WriteLine(s); }
    }
}
