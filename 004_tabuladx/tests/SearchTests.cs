/*
 * These tests query search.aspx against one collection, built and indexed once through the
 * IndexerTests helpers. They check the returned XML for hits, highlights, titles, paging, AND
 * matching, sorting, thumbnails, the collection list and errors. Config edits made inside a test
 * are set back before it ends when later tests depend on them.
 */
using System;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using System.Web;
using System.Xml.Linq;
using Xunit;

[Collection("site")]
public class SearchTests
{
    readonly SiteFixture site;
    /// <summary>
    /// The id is static because xUnit builds a new instance for each test, and the collection
    /// should be made and indexed only once.
    /// </summary>
    static string id;

    public SearchTests(SiteFixture fixture)
    {
        site = fixture;
        if (id != null) return;
        // .Result blocks until the site has created the collection.
        id = IndexerTests.NewCollection(site).Result;
        IndexerTests.Run(site, id, "index");
    }

    Task<XElement> Search(string query) { return IndexerTests.Search(site, "collectionid=" + id + "&" + query); }

    /// <summary>
    /// Returns the file names of the upath elements, in result order.
    /// </summary>
    static string[] Files(XElement r) { return r.Descendants("upath").Select(e => Path.GetFileName(e.Value)).ToArray(); }

    [Fact]
    public async Task Hits_highlights_titles_and_add_fields()
    {
        // Extra add_ parameters are echoed under search. A name containing a space comes back
        // XML-encoded as add_two_x0020_words.
        var r = await Search("query=charlie&add_tag=x&add_two%20words=y");
        Assert.Equal("2", r.Element("hits").Value);
        Assert.Equal("x", r.Element("search").Element("add_tag").Value);
        Assert.Equal("y", r.Element("search").Element("add_two_x0020_words").Value);
        Assert.Equal("2", (await Search("query=charlie&resultfields=path,%20title")).Element("hits").Value);
        Assert.Equal("1", (await Search("query=alpha&indexdirectory=" + Uri.EscapeDataString(Path.GetTempPath()))).Element("hits").Value);
        Assert.All(r.Descendants("highlight"), h => Assert.Equal("charlie", h.Element("B").Value));
        var titles = r.Descendants("title").Select(t => t.Value).OrderBy(t => t).ToArray();
        // c.txt gets no title from the indexer. Its expected title is its own text with the
        // ampersand, angle brackets and quotes dropped, and shortened after "kilo".
        Assert.Equal(new[] { "Alpha Doc", "charlie  echo foxtrot golf hotel india juliet kilo" }, titles);
        Assert.Contains(r.Descendants("pages"), p => p.Value == "3");
    }

    [Fact]
    public async Task Paging_and_the_AND_operator()
    {
        // alpha, delta and echo match a.pdf, b.pdf and c.txt, giving 3 hits. With 2 per page and a
        // start of 3, only the third row is returned, so resultend is also 3.
        var r = await Search("query=alpha+OR+delta+OR+echo&resultsperpage=2&resultstart=3");
        Assert.Equal(new[] { "3", "3", "3" }, new[] { r.Element("hits").Value, r.Element("search").Element("resultstart").Value, r.Element("search").Element("resultend").Value });
        Assert.Equal("3", r.Descendants("row").Single().Value);
        // Only a.pdf holds both bravo and charlie, so two terms with no operator must both match.
        Assert.Equal(new[] { "a.pdf" }, Files(await Search("query=bravo+charlie")));
        IndexerTests.Edit(IndexerTests.Config(site, id), "resultsperpage", "");
        // A blank resultsperpage falls back to 10. The next line sets the value back for the other
        // tests.
        Assert.Equal("10", (await Search("query=alpha")).Element("search").Element("resultsperpage").Value);
        IndexerTests.Edit(IndexerTests.Config(site, id), "resultsperpage", "10");
    }

    [Fact]
    public async Task Sorts_by_string_and_int_both_ways()
    {
        Assert.Equal(new[] { "a.pdf", "b.pdf" }, Files(await Search("query=bravo&sortorder=path&sortasc=true")));
        Assert.Equal(new[] { "b.pdf", "a.pdf" }, Files(await Search("query=bravo&sortorder=path&sortasc=false")));
        // a.pdf has 3 pages and b.pdf has 12. The int sort puts 3 first, where a string sort would
        // put "12" first.
        Assert.Equal(new[] { "a.pdf", "b.pdf" }, Files(await Search("query=bravo&sortorder=pages&sorttype=int&sortasc=true")));
        Assert.Equal(new[] { "b.pdf", "a.pdf" }, Files(await Search("query=bravo&sortorder=pages&sorttype=int&sortasc=false")));
    }

    [Fact]
    public async Task Thumbnails_only_when_set()
    {
        var thumbs = (await Search("query=bravo")).Descendants("thumbnailpath").ToArray();
        Assert.Equal(2, thumbs.Length);
        // The thumbnail paths come back URL-encoded and point at files that exist.
        Assert.All(thumbs, t => Assert.True(File.Exists(HttpUtility.UrlDecode(t.Value))));
        Assert.Empty((await Search("query=bravo&thumbnails=false")).Descendants("thumbnailpath"));
    }

    [Fact]
    public async Task Collection_list_with_the_default_collection()
    {
        // With this collection set as the default, the query below gives no collectionid and still
        // searches it.
        IndexerTests.Edit(Path.Combine(site.SiteDir, "config", "tabuladx_config.xml"), "defaultcollection", id);
        IndexerTests.Edit(IndexerTests.Config(site, id), "collectiondescription", "Sales & Marketing");
        var r = await IndexerTests.Search(site, "collectionlist=1&query=alpha");
        Assert.Equal((id, "Sales & Marketing"), (r.Element("search").Element("collectionid").Value, r.Element("search").Element("collectiondescription").Value));
        Assert.Contains(r.Element("allcollections").Elements("option"), o => o.Element("value").Value == id && o.Element("name").Value == "Collection " + id);
        Assert.Equal("1", r.Element("hits").Value);
    }

    [Fact]
    public async Task Missing_collectionid_is_an_error()
    {
        var r = await IndexerTests.Search(site, "query=alpha");
        Assert.Equal("error", r.Element("searchstatus").Value);
        Assert.Equal("Error - collectionid has not been supplied", r.Element("message").Value);
    }

    [Fact]
    public async Task Query_that_does_not_parse_is_reported()
    {
        // The unbalanced parenthesis makes the query fail to parse.
        string page = await site.Client.GetStringAsync(site.BaseUrl + "search.aspx?collectionid=" + id + "&query=" + HttpUtility.UrlEncode("bravo AND ("));
        Assert.Contains("Please check the query syntax", page);
    }
}
