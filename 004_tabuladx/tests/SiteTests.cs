/*
 * Exercises the site's admin pages over HTTP: logon, creating, editing and deleting collections,
 * licence settings, schedules, index and clear now, render.aspx and plain pages. Results are
 * checked in the page text and in the XML config files on disk. Get and Post block on the shared
 * client, and NewClient gives a fresh cookie jar, which means a new session. Because the fixture
 * is shared, tests that change global settings call Settings with its defaults at the end: the
 * trial key, blank passwords, no index user and default collection 1001.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Text.RegularExpressions;
using System.Threading;
using System.Xml.Linq;
using Xunit;

[Collection("site")]
public class SiteTests
{
    readonly SiteFixture f;
    public SiteTests(SiteFixture f) { this.f = f; }

    /// <summary>
    /// .Result blocks, so each request finishes before the next step runs.
    /// </summary>
    static string Get(HttpClient c, string url) => c.GetStringAsync(url).Result;
    string Get(string url) => Get(f.Client, url);
    static string Post(HttpClient c, string url, params string[] kv)
    {
        var form = new List<KeyValuePair<string, string>>();
        // Arguments are read as name and value pairs for the form body.
        for (int i = 0; i < kv.Length; i += 2) form.Add(new(kv[i], kv[i + 1]));
        return c.PostAsync(url, new FormUrlEncodedContent(form)).Result.Content.ReadAsStringAsync().Result;
    }
    string Post(string url, params string[] kv) => Post(f.Client, url, kv);
    HttpClient NewClient() => new HttpClient(new HttpClientHandler { CookieContainer = new CookieContainer() }) { BaseAddress = f.Client.BaseAddress };

    /// <summary>
    /// Called with only a client, this posts the default values and restores the shared settings.
    /// </summary>
    string Settings(HttpClient c, string key = "TABULADXTRIAL", string admin = "", string user = "", string password = "", string defaultCollection = "1001") =>
        Post(c, "configuration.aspx", "action", "update", "licensekey", key, "adminpassword", admin, "indexusername", user, "indexuserpassword", password, "defaultcollection", defaultCollection);

    string Create()
    {
        Get("main.aspx");
        // The new collection's id is read from the confirmation text.
        return Regex.Match(Get("createcollection.aspx"), @"Collection (\d+) created").Groups[1].Value;
    }
    /// <summary>
    /// Reads the first element with that name from the collection's config file.
    /// </summary>
    string Config(string id, string name) => XDocument.Load(Path.Combine(f.SiteDir, "collections", id, "config_" + id + ".xml")).Descendants(name).First().Value;
    /// <summary>
    /// Posts the whole edit form. Checkboxes are sent as "on", and XMPFields uses CRLF between
    /// names, which the site stores as "a;b".
    /// </summary>
    string Edit(string id, string thumbnailFolder, string folders = "", string pattern = "*.pdf") =>
        Post("editcollection.aspx?collectionid=" + id, "collectionid", id, "collectionupdate", "Save", "collectionName", "Name " + id, "collectionDescription", "Described",
            "folderPaths", folders, "filePattern", pattern, "indexFolder", Path.Combine(f.SiteDir, "collections", id, "index"), "indexBatchSize", "50", "resultsPerPage", "20",
            "XSLFile", "xml", "thumbnailFolder", thumbnailFolder, "indexLogFile", "", "sortorder", "path", "sorttype", "string", "sortasc", "true", "XMPFields", "a\r\nb", "indexLogging", "on", "thumbnails", "on");

    [Fact]
    public void LogOnWithBlankRightAndWrongPassword()
    {
        var c = NewClient();
        // A new session without logon is sent back to the logon page.
        Assert.Contains("parent.location='main.aspx?mode=logon'", Get(c, "documentation.aspx"));
        // While the admin password is blank, a blank password logs on.
        Assert.Contains("parent.location='main.aspx'", Post(c, "logon.aspx", "password", ""));
        Assert.Contains("<h3>Tabula DX</h3>", Get(c, "documentation.aspx"));
        // main.aspx frames editcollection.aspx with the requested collection id.
        Assert.Contains("src=\"editcollection.aspx?collectionid=7\"", Get(c, "main.aspx?mode=editcollection&collectionid=7"));

        Assert.Contains("Settings Updated", Settings(c, admin: "s3cret"));
        // The admin password is not written to the global config as typed.
        Assert.DoesNotContain("s3cret", File.ReadAllText(Path.Combine(f.SiteDir, "config", "tabuladx_config.xml")));
        var d = NewClient();
        Assert.Contains("Incorrect Password", Post(d, "logon.aspx", "password", "wrong"));
        Assert.Contains("parent.location='main.aspx?mode=logon'", Get(d, "collections.aspx"));
        Assert.Contains("form1", Get(d, "main.aspx?mode=logon") + Get(d, "logon.aspx"));
        Assert.Contains("parent.location='main.aspx'", Post(d, "logon.aspx", "password", "s3cret"));
        Assert.Contains("Collection Name", Get(d, "collections.aspx"));
        Assert.Contains("value=\"s3cret\"", Get(d, "configuration.aspx"));
        Settings(d);
        // After Settings restores a blank admin password, any password logs on.
        Assert.Contains("parent.location='main.aspx'", Post(NewClient(), "logon.aspx", "password", "any"));
    }

    [Fact]
    public void CreateListEditAndDeleteCollection()
    {
        string id = Create(), dir = Path.Combine(f.SiteDir, "collections", id);
        Assert.Equal("Created", Config(id, "collectionstatus"));
        // A new collection already has an empty Lucene index (segments.gen) and a thumbnails
        // folder.
        Assert.True(File.Exists(Path.Combine(dir, "index", "segments.gen")) && Directory.Exists(Path.Combine(dir, "thumbnails")));
        Assert.Contains("collectionid=" + id + ">Collection " + id + " </a></td><td valign=top width=200>Created - 0 docs", Get("collections.aspx"));
        Assert.Contains("value=\"*.pdf\"", Get("main.aspx?mode=editcollection&collectionid=" + id) + Get("editcollection.aspx?collectionid=" + id));

        // A thumbnail folder that does not exist rejects the whole save, so the name stays
        // unchanged on the next line.
        Assert.Contains("Thumbnail Folder /nowhere Does Not Exist", Edit(id, "/nowhere"));
        Assert.Equal("Collection " + id, Config(id, "collectionname"));
        // The folder list uses CRLF between paths, and one path is missing and holds an
        // apostrophe.
        string page = Edit(id, Path.Combine(dir, "thumbnails"), "/tmp\r\n/nowhere/O'Brien");
        // The missing folder is reported in an alert with the apostrophe and CRLF escaped, but the
        // save still goes through.
        Assert.Contains("alert('Cannot Access /nowhere/O\\u0027Brien\\r\\n", page);
        Assert.Contains("Collection Updated", page);
        // The textarea shows the paths one per line with the apostrophe HTML-encoded, while the
        // config stores them joined with ';'.
        Assert.Contains("<textarea name=\"folderPaths\" rows=\"3\" cols=\"60\">/tmp\n/nowhere/O&#39;Brien</textarea>", page);
        Assert.Contains("name=\"thumbnails\" checked", page);
        // alwaysoptimize is "false" because the form never sent it, and thumbnails is "true"
        // because it was sent as "on".
        Assert.Equal(("Name " + id, "/tmp;/nowhere/O'Brien", "50", "20", "path", "a;b", "true", "false"),
            (Config(id, "collectionname"), Config(id, "folderpaths"), Config(id, "indexbatchsize"), Config(id, "resultsperpage"), Config(id, "sortorder"), Config(id, "xmpfields"), Config(id, "thumbnails"), Config(id, "alwaysoptimize")));
        Assert.Contains(">Name " + id + " </a>", Get("collections.aspx"));

        // ..%5Cconfig decodes to ..\config, which is answered as Collection Not Found.
        Assert.Contains("Collection Not Found", Get("editcollection.aspx?collectionid=..%5Cconfig"));
        Assert.Contains("Collection Deleted", Post("editcollection.aspx?collectionid=" + id, "collectiondelete", "Delete"));
        // Deleting a collection removes its whole folder.
        Assert.False(Directory.Exists(dir));
    }

    [Fact]
    public void SettingsShowLicenceMessagesAndKeepValues()
    {
        Get("main.aspx");
        Assert.Contains("<b>Tabula DX Trial License</b>", Get("configuration.aspx"));
        Assert.Contains("Tabula DX Free Edition (1,000 Document Limit)", Settings(f.Client, "TABULADXFREEEDITION"));
        string page = Settings(f.Client, "ABCD-1234", user: "indexer", password: "pw", defaultCollection: "1234");
        // Any other key is refused with the licence-server message, yet the page keeps the values
        // that were typed.
        Assert.Contains("<b>Licence key refused: no licence server is available</b>", page);
        Assert.Contains("value=\"ABCD-1234\"", page);
        Assert.Contains("name=\"indexuserpassword\" value=\"pw\"", page);
        Assert.Contains("value=\"1234\"", Get("configuration.aspx"));
        var config = XDocument.Load(Path.Combine(f.SiteDir, "config", "tabuladx_config.xml")).Root;
        Assert.Equal(("indexer", "1234"), (config.Element("indexusername").Value, config.Element("defaultcollection").Value));
        // The index user's password is not stored as typed.
        Assert.NotEqual("pw", config.Element("indexuserpassword").Value);
        Settings(f.Client);
    }

    [Fact]
    public void SaveScheduleWritesItAndItsTask()
    {
        string id = Create(), task = Path.Combine(f.SiteDir, "tasks", "TabulaDX_" + id + "_SCHEDULE.job");
        // 10:30 PM appears in the triggers as 22:30.
        string Save(string type, string date = "2030-01-15") => Post("indexcollection.aspx?collectionid=" + id + "&indexaction=save", "scheduletype", type, "scheduledate", date, "hour", "10", "minute", "30", "ampm", "PM");
        foreach (var (type, trigger) in new[] { ("once", "Once 2030-01-15 22:30"), ("daily", "Daily 22:30"), ("weekly", "Weekly 22:30 Tuesday"), ("monthly", "Monthly 22:30 day 15"),
            ("minute", "Daily 22:30 every 1 min for 1440 min"), ("hour", "Daily 22:30 every 60 min for 1440 min") })
        {
            Assert.Contains("Schedule Updated", Save(type));
            Assert.Equal((type, "2030-01-15", "10", "30", "PM"), (Config(id, "scheduletype"), Config(id, "scheduledate"), Config(id, "schedulehour"), Config(id, "scheduleminute"), Config(id, "scheduleampm")));
            // Each save rewrites the same task file with the trigger for the current type. The
            // weekly and monthly triggers take the weekday and the day of month of scheduledate.
            Assert.Contains("Trigger=" + trigger + "\n", File.ReadAllText(task));
        }
        Assert.Contains("Parameters=/id=" + id + " /op=index", File.ReadAllText(task));
        Assert.Contains("document.f.scheduletype.value = 'hour'", Get("indexcollection.aspx?collectionid=" + id));
        Assert.Contains("Schedule Updated", Save("none"));
        // Choosing none deletes the task file.
        Assert.False(File.Exists(task));
        // Month 13 is an Invalid Date, and no task file is written.
        Assert.Contains("Invalid Date", Save("once", "2030-13-45"));
        Assert.False(File.Exists(task));
    }

    void WaitFor(string id, string numDocuments)
    {
        // Polls up to 300 times at 500 ms, about 150 seconds, and ignores read errors while the
        // indexer is saving the file. The final assert gives a readable failure message.
        for (int i = 0; i < 300; i++, Thread.Sleep(500))
            try { if (Config(id, "numdocuments") == numDocuments) return; } catch (IOException) { } catch (System.Xml.XmlException) { }
        Assert.Equal(numDocuments, Config(id, "numdocuments"));
    }

    [Fact]
    public void IndexAndClearNowRunTheIndexerThroughATaskOfTheIndexUser()
    {
        string id = Create(), docs = Path.Combine(Path.GetDirectoryName(f.SiteDir), "docs" + id), task = Path.Combine(f.SiteDir, "tasks", "TabulaDX_" + id + "_NOW.job");
        Directory.CreateDirectory(docs);
        // Writing files 0 to 1000 inclusive gives 1001 files, one more than 1000.
        for (int i = 0; i <= 1000; i++) File.WriteAllText(Path.Combine(docs, i + ".txt"), "word" + i);
        Edit(id, Path.Combine(f.SiteDir, "collections", id, "thumbnails"), docs, "*.txt");
        Settings(f.Client, user: "indexer", password: "pw");
        Assert.Contains("Index Collection Initiated", Get("indexcollection.aspx?collectionid=" + id + "&indexaction=indexnow"));
        // The task runs the indexer under the index user set just before.
        Assert.Contains("Parameters=/id=" + id + " /op=index\nComment=Tabula DX indexing for Collection " + id + "\nAccount=indexer\n", File.ReadAllText(task));
        WaitFor(id, "1001");
        // With 1001 documents indexed, a search under the trial key reports the limit as exceeded.
        Assert.Contains("Trial License : Maximum Number of Documents Exceeded (1001)", Get("search.aspx?collectionid=" + id + "&query=word1"));
        Assert.Contains("Clear Collection Initiated", Get("indexcollection.aspx?collectionid=" + id + "&indexaction=clearnow"));
        Assert.Contains("/op=clear", File.ReadAllText(task));
        WaitFor(id, "0");
        Settings(f.Client);
    }

    [Fact]
    public void RenderServesTextPdfAndResizedImage()
    {
        string id = Create(), dir = Path.Combine(f.SiteDir, "collections", id), docs = Path.Combine(Path.GetDirectoryName(f.SiteDir), "docs" + id);
        string txt = Path.Combine(dir, "indexlog", "log.txt"), pdf = Path.Combine(docs, "a.pdf"), img = Path.Combine(dir, "thumbnails", "0.gif");
        Directory.CreateDirectory(docs);
        File.WriteAllText(txt, "log line");
        File.WriteAllText(pdf, "%PDF-1.4");
        File.Copy(Path.Combine(f.SiteDir, "img", "createnewcoll.gif"), img);
        // lastlogfile is pointed at the text file and folderpaths at the docs folder, after a
        // folder that does not exist. web.config under the site lies in neither place, and the
        // loop at the end sees it refused.
        IndexerTests.Edit(IndexerTests.Config(f, id), "lastlogfile", txt, "folderpaths", "/nowhere;" + docs);
        var r = f.Client.GetAsync("render.aspx?txt=" + Uri.EscapeDataString(txt)).Result;
        Assert.Equal(("text/plain", "log line"), (r.Content.Headers.ContentType.MediaType, r.Content.ReadAsStringAsync().Result));
        r = f.Client.GetAsync("render.aspx?doc=" + Uri.EscapeDataString(pdf)).Result;
        Assert.Equal(("application/pdf", "%PDF-1.4"), (r.Content.Headers.ContentType.MediaType.ToLower(), r.Content.ReadAsStringAsync().Result));
        r = f.Client.GetAsync("render.aspx?img=" + Uri.EscapeDataString(img)).Result;
        byte[] jpg = r.Content.ReadAsByteArrayAsync().Result;
        // Finds the SOF0 marker, bytes FF C0. The height is at offsets 5 and 6 after it and the
        // width at offsets 7 and 8, both big-endian, so the expected image is 100 wide and 16
        // high.
        int sof = Enumerable.Range(0, jpg.Length - 9).First(i => jpg[i] == 0xFF && jpg[i + 1] == 0xC0);
        Assert.Equal(("image/jpeg", 16, 100), (r.Content.Headers.ContentType.MediaType, jpg[sof + 5] * 256 + jpg[sof + 6], jpg[sof + 7] * 256 + jpg[sof + 8]));
        // A file that does not exist is reported as Could not render.
        Assert.Contains("Could not render /nowhere.gif", Get("render.aspx?img=/nowhere.gif"));
        foreach (string kind in new[] { "txt", "doc" })
            Assert.Contains("Could not render", Get("render.aspx?" + kind + "=" + Uri.EscapeDataString(Path.Combine(f.SiteDir, "web.config"))));
    }

    [Fact]
    public void TestConfigAndPlainPages()
    {
        Create();
        // testconfig.aspx runs after Create, so at least one collection exists when it reports
        // Access OK.
        Assert.Contains("Access OK - Collection contains", Get("testconfig.aspx"));
        Assert.Contains("url=main.aspx", Get("Default.aspx"));
        Assert.Contains("<table", Get("calendar.aspx"));
        Assert.Contains("action=\"search.aspx\"", Get("searchall.aspx"));
    }
}
