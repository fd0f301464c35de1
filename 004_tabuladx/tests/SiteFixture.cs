/*
 * Starts host/start.sh in its own session on a free loopback port, with a fresh folder for the
 * site copy. It waits until Default.aspx answers, then shares one cookie-keeping HttpClient with
 * every test class in the "site" collection. Dispose stops the host, kills leftover processes
 * whose command line names this copy, and deletes the temporary folder.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Net.Http;
using System.Net.Sockets;
using System.Threading;
using Xunit;

[CollectionDefinition("site")] public class SiteCollection : ICollectionFixture<SiteFixture> {}

// Serves a copy of the built site (004_tabuladx/src with bin/) with host/start.sh (Apache 2 + mod_mono) on a free loopback port.
public class SiteFixture : IDisposable
{
    public string SiteDir;
    public string BaseUrl;
    public HttpClient Client;
    Process host;

    public SiteFixture()
    {
        string root = AppContext.BaseDirectory;
        while (!File.Exists(Path.Combine(root, "Site.csproj"))) root = Path.GetDirectoryName(root.TrimEnd('/'));
        SiteDir = Path.Combine(Path.GetTempPath(), "tabuladx-" + Guid.NewGuid().ToString("N"), "site");
        // Port 0 lets the system pick a free port. The listener is stopped so start.sh can bind
        // that port.
        var l = new TcpListener(IPAddress.Loopback, 0);
        l.Start();
        int port = ((IPEndPoint)l.LocalEndpoint).Port;
        l.Stop();
        BaseUrl = "http://127.0.0.1:" + port + "/";
        // own session: Apache signals its whole process group when it stops
        host = Process.Start("setsid", new[] { "sh", Path.Combine(root, "host", "start.sh"), port.ToString(), SiteDir, SiteDir + "-run" });
        Client = new HttpClient(new HttpClientHandler { CookieContainer = new CookieContainer() }) { BaseAddress = new Uri(BaseUrl) };
        // The probe uses its own client without cookies, so polling adds no session to Client.
        using var probe = new HttpClient { BaseAddress = Client.BaseAddress };
        // Polls up to about 241 times at 500 ms, roughly two minutes, and gives up early if the
        // host process exits.
        for (int i = 0; ; i++)
        {
            try { if (probe.GetAsync("Default.aspx").Result.IsSuccessStatusCode) break; } catch (Exception) { }
            if (i > 240 || host.HasExited) throw new Exception("The site did not start at " + BaseUrl);
            Thread.Sleep(500);
        }
    }

    public void Dispose()
    {
        Client.Dispose();
        // kill sends the default signal to the setsid-started shell, and the next line waits for
        // it to end.
        Process.Start("kill", host.Id.ToString()).WaitForExit();
        host.WaitForExit();
        foreach (var p in Process.GetProcesses()) // mod-mono-server (own session) and indexers of this copy
            try { if (File.ReadAllText("/proc/" + p.Id + "/cmdline").Contains(SiteDir)) p.Kill(); } catch (Exception) { }
        // Deleting the parent also removes the "-run" folder and the docs folders the tests make
        // beside the site.
        try { Directory.Delete(Path.GetDirectoryName(SiteDir), true); } catch (Exception) { }
    }
}
