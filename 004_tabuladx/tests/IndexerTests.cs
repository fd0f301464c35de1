/*
 * These tests drive the indexer end to end. A collection is created through the site's pages, its
 * config XML is edited on disk to point at a temporary folder of generated files, and tabuladx.exe
 * is run under mono or started over HTTP. The results are then checked in the config, the log file
 * and the XML from search.aspx. NewCollection, Config, Edit, Run and Search are shared with
 * SearchTests, and the "site" collection gives every class the same SiteFixture.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading.Tasks;
using System.Xml;
using System.Xml.Linq;
using Xunit;

[Collection("site")]
public class IndexerTests
{
    readonly SiteFixture site;
    public IndexerTests(SiteFixture fixture) { site = fixture; }

    // A new collection (made by the site) over a folder of two PDFs, a text file and a .doc the pattern leaves out.
    internal static async Task<string> NewCollection(SiteFixture site)
    {
        // A fresh folder for each collection means each collection sees exactly these four files.
        string docs = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString());
        Directory.CreateDirectory(docs + "/sub");
        Pdf(docs + "/a.pdf", "alpha bravo charlie", "Alpha Doc", 3);
        Pdf(docs + "/sub/b.pdf", "bravo delta", "Bravo Doc", 12);
        File.WriteAllText(docs + "/c.txt", "charlie & echo <foxtrot> \"golf\" hotel india juliet kilo lima mike november oscar");
        File.WriteAllText(docs + "/d.doc", "alpha bravo charlie");
        await site.Client.GetStringAsync(site.BaseUrl + "logon.aspx");
        string page = await site.Client.GetStringAsync(site.BaseUrl + "createcollection.aspx");
        // If the confirmation text is missing, the group's value is the empty string.
        string id = Regex.Match(page, @"Collection (\d+) created").Groups[1].Value;
        // The pattern *.pdf;*.txt leaves d.doc out. Per-file logging and thumbnails are switched
        // on.
        Edit(Config(site, id), "folderpaths", docs, "filepattern", "*.pdf;*.txt", "thumbnails", "true", "indexlogging", "true");
        return id;
    }

    /// <summary>
    /// Writes a minimal PDF by hand. Object 1 is the catalog, 2 the page tree, 3 the font, 4 one
    /// content stream shared by every page, 5 the Info dictionary with the title, and objects from
    /// 6 onward are the pages. For example, 3 pages give Kids [6 0 R 7 0 R 8 0 R].
    /// </summary>
    static void Pdf(string file, string text, string title, int pages)
    {
        string s = "BT /F1 12 Tf 50 700 Td (" + text + ") Tj ET";
        var o = new List<string> { "<</Type/Catalog/Pages 2 0 R>>",
            "<</Type/Pages/Count " + pages + "/Kids[" + string.Join(" ", Enumerable.Range(6, pages).Select(i => i + " 0 R")) + "]>>",
            "<</Type/Font/Subtype/Type1/BaseFont/Helvetica>>", "<</Length " + s.Length + ">>stream\n" + s + "\nendstream", "<</Title(" + title + ")>>" };
        o.AddRange(Enumerable.Repeat("<</Type/Page/Parent 2 0 R/MediaBox[0 0 612 792]/Resources<</Font<</F1 3 0 R>>>>/Contents 4 0 R>>", pages));
        var pdf = new StringBuilder("%PDF-1.4\n");
        // The xref count is the number of objects plus one, for the free entry 0.
        var xref = new StringBuilder("xref\n0 " + (o.Count + 1) + "\n0000000000 65535 f \n");
        for (int i = 0; i < o.Count; i++)
        {
            // Each offset is the length written so far, recorded before its object is appended.
            // This equals the byte offset because every character here is ASCII.
            xref.Append(pdf.Length.ToString("D10") + " 00000 n \n");
            pdf.Append(i + 1 + " 0 obj\n" + o[i] + "\nendobj\n");
        }
        // startxref holds pdf.Length, which is where the xref table begins.
        File.WriteAllText(file, pdf.ToString() + xref + "trailer\n<</Size " + (o.Count + 1) + "/Root 1 0 R/Info 5 0 R>>\nstartxref\n" + pdf.Length + "\n%%EOF");
    }

    internal static string Config(SiteFixture site, string id) { return Path.Combine(site.SiteDir, "collections", id, "config_" + id + ".xml"); }

    internal static void Edit(string file, params string[] pairs)
    {
        var x = new XmlDocument();
        x.Load(file);
        for (int i = 0; i < pairs.Length; i += 2) x.SelectSingleNode("/*/" + pairs[i]).InnerText = pairs[i + 1];
        x.Save(file);
    }

    static string Read(SiteFixture site, string id, string name) { return XDocument.Load(Config(site, id)).Root.Element(name).Value; }

    internal static void Run(SiteFixture site, string id, string op)
    {
        // Run waits for the indexer to exit but does not check its exit code.
        Process.Start("mono", Path.Combine(site.SiteDir, "bin", "tabuladx.exe") + " /id=" + id + " /op=" + op).WaitForExit();
    }

    internal static async Task<XElement> Search(SiteFixture site, string query)
    {
        return XDocument.Parse(await site.Client.GetStringAsync(site.BaseUrl + "search.aspx?" + query)).Root;
    }

    [Fact]
    public async Task Index_then_clear_records_status_count_date_and_log()
    {
        string id = await NewCollection(site);
        Run(site, id, "index");
        Assert.Equal("Indexed", Read(site, id, "collectionstatus"));
        // The three documents are a.pdf, b.pdf and c.txt.
        Assert.Equal("3", Read(site, id, "numdocuments"));
        Assert.InRange(DateTime.ParseExact(Read(site, id, "lastupdated"), "dd-MMM-yyyy HH:mm:ss", null), DateTime.Now.AddMinutes(-1), DateTime.Now);
        string log = File.ReadAllText(Read(site, id, "lastlogfile"));
        Assert.Contains("b.pdf", log);
        Assert.DoesNotContain("d.doc", log);
        // "charlie" occurs in a.pdf and c.txt, so the search finds 2 hits.
        Assert.Equal("2", (await Search(site, "collectionid=" + id + "&query=charlie")).Element("hits").Value);

        Run(site, id, "clear");
        Assert.Equal("Cleared", Read(site, id, "collectionstatus"));
        Assert.Equal("0", Read(site, id, "numdocuments"));
        Assert.Equal("0", (await Search(site, "collectionid=" + id + "&query=charlie")).Element("hits").Value);
    }

    [Fact]
    public async Task Index_now_over_http_runs_the_indexer()
    {
        string id = await NewCollection(site);
        Edit(Path.Combine(site.SiteDir, "config", "tabuladx_config.xml"), "indexusername", "");
        await site.Client.GetStringAsync(site.BaseUrl + "indexcollection.aspx?collectionid=" + id + "&indexaction=indexnow");
        string status = "";
        // The loop polls up to 60 times at 500 ms, about 30 seconds. An XmlException is ignored
        // because the file may be read while the indexer is saving it.
        for (int i = 0; i < 60 && status != "Indexed"; i++)
        {
            await Task.Delay(500);
            try { status = Read(site, id, "collectionstatus"); } catch (XmlException) { }
        }
        Assert.Equal("Indexed", status);
        Assert.Equal("3", Read(site, id, "numdocuments"));
    }
}
