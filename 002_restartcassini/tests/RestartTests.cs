/*
 * Each test makes a temporary SERVICES_DIR, optionally writes a file named after the service that
 * holds its status, runs the built program against that folder, and then checks the printed
 * output, the exit code and the status lines left in the file.
 */
using System;
using System.Diagnostics;
using System.IO;
using Xunit;

public class RestartTests {
    const string Name = "Ultidev Cassini Web Server for ASP.Net 2.0";

    // Runs the built program as users do, with SERVICES_DIR set to a new folder; returns what it printed.
    static string Run(string dir, int exitCode = 0) {
        var psi = new ProcessStartInfo("dotnet", Path.Combine(AppContext.BaseDirectory, "restartcassini.dll")) { RedirectStandardOutput = true };
        psi.Environment["SERVICES_DIR"] = dir;
        using var p = Process.Start(psi);
        string output = p.StandardOutput.ReadToEnd();
        p.WaitForExit();
        Assert.Equal(exitCode, p.ExitCode);
        return output;
    }

    /// <summary>
    /// Passing null gives an empty folder with no file for the service, which is the case
    /// UnknownServiceIsReported needs.
    /// </summary>
    static string Service(string status) {
        string dir = Directory.CreateTempSubdirectory().FullName;
        // The trailing newline keeps the first status on its own line, so later lines read back as
        // separate entries.
        if (status != null) File.WriteAllText(Path.Combine(dir, Name), status + "\n");
        return dir;
    }

    [Fact]
    public void RunningServiceIsStoppedThenStarted() {
        string dir = Service("Running");
        Run(dir);
        // The file keeps one line per status, so Running, Stopped, Running records a stop followed
        // by a start.
        Assert.Equal(new[] { "Running", "Stopped", "Running" }, File.ReadAllLines(Path.Combine(dir, Name)));
    }

    [Fact]
    public void StoppedServiceStillGetsStarted() {
        string dir = Service("Stopped");
        Assert.Contains("Cannot stop", Run(dir));
        Assert.Equal(new[] { "Running", "Running" }, File.ReadAllLines(Path.Combine(dir, Name)));
    }

    [Fact]
    public void UnknownServiceIsReported() {
        // The expected exit code of 1 is checked inside Run before the output is searched.
        Assert.Contains("Cannot open " + Name, Run(Service(null), 1));
    }
}
