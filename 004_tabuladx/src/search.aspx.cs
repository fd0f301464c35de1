/*
 * Answers a search request against a Lucene.Net index and writes the result as one XML document,
 * optionally tied to an XSL stylesheet. Page_Load reads tuning values from appSettings and takes
 * request parameters. It then calls lookupCollectionDetails to load the chosen collection's
 * config, which supplies the index folder, stylesheet, thumbnail flag, sort defaults and page
 * size; some request parameters may then override these. Next it checks the license and index
 * access, parses and runs the query, and pages through the hits, emitting the requested fields and
 * using highlight for snippets. Setup errors go to doError, which writes an error document and
 * ends the response.
 */
using System;
using System.Configuration;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Xml;

using Lucene.Net.Analysis;
using Lucene.Net.Analysis.Standard;
using Lucene.Net.Documents;
using Lucene.Net.Index;
using Lucene.Net.QueryParsers;
using Lucene.Net.Search;
using Lucene.Net.Search.Highlight;
using System.Text;

public partial class search : System.Web.UI.Page {


    private string query = null;
    private string collectionid = null;
    private string collectionlist = null;
    private string resultfields = null;
    /// <summary>
    /// Sort settings for this request: taken from the request, or copied from the collection
    /// defaults further down.
    /// </summary>
    private string sortorder = null;
    private string sorttype = null;
    private string sortasc = null;
    private string[] resultfieldsArray;
    
    private int hitcount = 0;
    private int resultstart = 1;
    private int resultend;
    /// <summary>
    /// Shared by query parsing and by highlight, so query terms and the re-tokenized contents are
    /// split the same way.
    /// </summary>
    private static Analyzer analyzer = new StandardAnalyzer();

    private string xslFile = "";
    private string indexDirectory = "";
    /// <summary>
    /// Raw text from config or request; only a case-insensitive "true" turns on thumbnailpath
    /// output.
    /// </summary>
    private string thumbNailsString = "";
    private bool thumbNailsBool = false;
    /// <summary>
    /// Set from the license check; when true, the index size is checked against the license limit.
    /// </summary>
    private bool isTrial = true;
    private string logo = "";
    private string collectiondescription = "";
    private int resultsPerPage = 10;
    /// <summary>
    /// These statics are overwritten from appSettings on each load and are shared by every request
    /// in the process, so the initial values matter only until the first load sets them.
    /// </summary>
    private static int generatedTitleLength = 50;
    private static int highlightMaxDocBytesToAnalyze = 100000;
    private static int highlightNumFragments = 2;
    private static string highlightDelimiter = "...";
    private static int highlightLength = 200;
    private static string defaultOperator = "";
    private static bool searchall = true;
    /// <summary>
    /// Collection-level sort defaults set by lookupCollectionDetails; they are used only when the
    /// request gives no sortorder.
    /// </summary>
    private string sortOrder = "";
    private string sortType = "";
    private string sortAsc = "";

    protected void Page_Load(object sender, EventArgs e) {
        string resultString;
        // Holds the name of the setting being read, so a conversion failure can report which one
        // failed.
        string processingStep = "";
        
        try
        {
            processingStep = "generatedTitleLength";
            // Convert.ToInt32 turns a missing setting (null) into 0, while text that is not a
            // number throws and lands in the catch below.
            generatedTitleLength = Convert.ToInt32(System.Configuration.ConfigurationManager.AppSettings["generatedTitleLength"]);

            processingStep = "highlightMaxDocBytesToAnalyze";
            highlightMaxDocBytesToAnalyze = Convert.ToInt32(System.Configuration.ConfigurationManager.AppSettings["highlightMaxDocBytesToAnalyze"]);

            processingStep = "highlightNumFragments";
            highlightNumFragments = Convert.ToInt32(System.Configuration.ConfigurationManager.AppSettings["highlightNumFragments"]);

            processingStep = "highlightDelimiter";
            highlightDelimiter = System.Configuration.ConfigurationManager.AppSettings["highlightDelimiter"];

            processingStep = "highlightLength";
            highlightLength = Convert.ToInt32(System.Configuration.ConfigurationManager.AppSettings["highlightLength"]);

            processingStep = "defaultOperator";
            defaultOperator = System.Configuration.ConfigurationManager.AppSettings["defaultOperator"];

            processingStep = "resultstart";
            
            if (Request["resultstart"] != null)
            {
                // A non-numeric value falls back to the first result instead of failing the
                // request.
                try { resultstart = Convert.ToInt32(Request["resultstart"]); }
                catch (Exception)
                {
                    resultstart = 1;
                }
            }

            if (Request["logo"] != null && Request["logo"] != "")
                logo = Request["logo"];
            else
                logo = "1";


        }
            catch (Exception ex)
        {
            doError("Error Processing Configuration Settings : " + processingStep, ":" + ex.Message);
        }


        // A missing query is normalized to empty so later checks compare only with ""; an empty
        // query runs no search and ends with status blank.
        query = Request["query"];
        if (query == null || query == "")
        {
            query = "";
           
        }
        resultfields = Request["resultfields"];
        
        if (resultfields == null || resultfields == "")
        {
            // Default field list when the request names none; each name becomes an element in
            // every result.
            resultfields = "highlight,path,title,thumbnailpath,pages";
        }
        
        collectionlist = Request["collectionlist"];

        collectionid = Request["collectionid"];
        // When a collection list is requested but no collection is chosen, the default collection
        // from the site config is used.
        if (collectionlist != null && collectionid == null)
        {
            collectionid = doGetDefaultCollection();
        }
        // doError ends the response, so nothing below runs without a collection id.
        if (collectionid == null || collectionid == "")
            doError("Error - collectionid has not been supplied","");

        // Must run before the overrides below, because it resets indexDirectory, xslFile and
        // thumbNailsString from the collection's config.
        lookupCollectionDetails();
        
        try
        {
            
            if (Request["xslFile"] != null)
                xslFile = Request["xslfile"];

            // A caller may point at another index folder only when no collection list is requested
            // and the folder resolves inside the collections folder; otherwise the collection's
            // own indexfolder stays.
            if (collectionlist == null)
            {
                if (Request["indexDirectory"] != null && isInCollectionsDir(Request["indexdirectory"]))
                    indexDirectory = Request["indexdirectory"];
            }

            if (Request["thumbnails"] != null)
                thumbNailsString = Request["thumbnails"];

            // A non-numeric value throws here and is reported through doError.
            if (Request["resultsPerPage"] != null)
                resultsPerPage = Convert.ToInt32(Request["resultsPerPage"]);

        }
        catch (Exception)
        {
            doError("Error obtaining collection properties","");
        }

        if (thumbNailsString.ToLower() == "true")
            thumbNailsBool = true;
        else
            thumbNailsBool = false;


        resultString = "";
        // KeyValidate returns true only for a recognised license, so any other key, including the
        // trial and free keys, makes this a trial run. It also sets the static maxDocs and
        // hasLimit read just below; resultString only carries its message here and is reset later.
        isTrial = !tabuladx.license.KeyValidate(doGetLicenseKey(), ref resultString);


        try
        {
            // Opened and closed only to prove the index folder can be read before any output; a
            // failure writes a plain message and ends the response.
            IndexReader reader = IndexReader.Open(indexDirectory);
            reader.Close();
        }
        catch (Exception ex)
        {
            Response.Write("<BR>Access Problem<BR>" + ex.Message);
            Response.Write("<BR><BR>*** This may be due to the web application not running with sufficient privilege or the index files have been deleted ***");
            Response.Write("<BR><BR>*** Please ensure that the application is running with integrated authentication or with a more privileged anonymous user configuration ***");
            Response.End();
        }

        if (isTrial)
        {
            IndexReader reader = IndexReader.Open(indexDirectory);
            // The limit applies only when the last license check left hasLimit set.
            if (tabuladx.license.hasLimit == true && reader.MaxDoc() > tabuladx.license.maxDocs)
                doError("Trial License : Maximum Number of Documents Exceeded (" + reader.MaxDoc() + ")","");
            reader.Close();
        }

       
        // Split does not trim, so spaces after commas become part of the field names.
        resultfieldsArray = resultfields.Split(',');


        Hits hits = null;
        Lucene.Net.Search.Query Pquery = null; 
        // The searcher is opened even for an empty query, so each exit below closes it before
        // ending the response.
        IndexSearcher searcher = new IndexSearcher(indexDirectory); 

        if (query != "")
        {

            try
            {
                // Terms without a field prefix search the contents field, and the parser combines
                // terms with OR unless the defaultOperator setting is AND.
                QueryParser queryParser = new QueryParser("contents", analyzer);
                if (defaultOperator == "AND")
                   queryParser.SetOperator(QueryParser.DEFAULT_OPERATOR_AND);


                Pquery = queryParser.Parse(query);
                
            }
            catch (Exception ex)
            {


                // A parse failure echoes the query back HTML-encoded and ends the request, so
                // Pquery is set whenever execution passes this block.
                Response.Write("<FONT COLOR=red>Sorry, an error occurred whilst processing the query : " + HttpUtility.HtmlEncode(query) + "<BR><BR>Please check the query syntax.</FONT>");
                Response.Write("<BR><BR>The technical errors are shown below which may be helpful to support staff : <BR>" + HttpUtility.HtmlEncode(ex.Message));
                Response.Write("<BR>" + ex.StackTrace);
                searcher.Close();
                Response.End();
            }
            
            sortorder = Request["sortorder"];
            sorttype = Request["sorttype"];
            sortasc = Request["sortasc"];

            // The collection defaults are used only when the request gives no sortorder, and then
            // all three are used together. A request sortorder without sorttype or sortasc sorts
            // each field as ascending text.
            if (sortorder == "" || sortorder == null)
            {
                sortorder = sortOrder;
                sorttype = sortType;
                sortasc = sortAsc;
            }
            
            if (sortorder != null && sortorder != "")
            {
               
                string[] sa = sortorder.Split(',');
                SortField[] fields = new SortField[sa.Length];

                string[] st = null;
                string[] sas = null;

                if (sorttype != null && sorttype != "")
                {
                    st = sorttype.Split(',');
                }
                if (sortasc != null && sortasc != "")
                {
                    sas = sortasc.Split(',');
                }

                // Missing positions keep the defaults: with sortorder "date,title", sorttype "int"
                // and sortasc "false", date sorts as a descending integer and title as ascending
                // text.
                for (int i = 0; i < sa.Length; i++)
                {
                    int sortType = SortField.STRING;
                    bool revSort = false;

                    if (st != null && st.Length > i)
                    {
                        if (st[i].ToLower() == "int") sortType = SortField.INT;
                    }
                    if (sas != null && sas.Length > i)
                    {
                        // Only the literal false, in any case, reverses a field; any other value
                        // keeps ascending order.
                        if (sas[i].ToLower() == "false") revSort = true;
                    }

                    fields[i] = new SortField(sa[i], sortType, revSort);
                }
                Sort s = new Sort(fields);

                hits = searcher.Search(Pquery, s); 
            }
            else
            {
                // With no sort fields the hits come back in relevance order.
                hits = searcher.Search(Pquery); 
            }

            hitcount = hits.Length();
        }
        else  
        {
            hitcount = 0;
        }

        // With 25 hits, 10 per page and resultstart 21, the page shows rows 21 to 25, and a
        // resultstart of 40 falls back to 1. With no hits, resultstart becomes 1 and resultend 0.
        if (resultstart > hitcount) resultstart = 1;
        if (resultstart < 1) resultstart = 1;
        resultend = resultstart + resultsPerPage - 1;
        if (resultend > hitcount) resultend = hitcount;

        

        Response.Clear();
        Response.ContentType = "text/xml";

        // Unless xslFile is the word xml, the document begins with an xml-stylesheet instruction
        // that replaces the declaration just assigned; with xml it begins with the plain
        // declaration.
        if (xslFile.ToLower() != "xml") resultString = "<?xml version=\"1.0\" encoding=\"utf-8\"?>"; else resultString = "<?xml version=\"1.0\" encoding=\"utf-8\"?>";
        if (xslFile.ToLower() != "xml") resultString = "<?xml-stylesheet type=\"text/xsl\" href=\"" + System.Security.SecurityElement.Escape(xslFile) + "\" ?>";

        resultString += "<searchresults>";
        resultString += "<search>";

        // Each query-string key containing add_ is echoed back as an element, its name made
        // XML-safe by EncodeLocalName and its value escaped, so a stylesheet can read it.
        foreach (string key in Request.QueryString.AllKeys)
        {
            if (key.ToString().IndexOf("add_") >= 0) resultString += "<" + XmlConvert.EncodeLocalName(key.ToString()) + ">" + System.Security.SecurityElement.Escape(Request[key].ToString()) + "</" + XmlConvert.EncodeLocalName(key.ToString()) + ">";
        }

        
        resultString += "<logo>" + System.Security.SecurityElement.Escape(logo) + "</logo>";
        resultString += "<collectionid>" + System.Security.SecurityElement.Escape(collectionid) + "</collectionid>";
        resultString += "<collectiondescription>" + System.Security.SecurityElement.Escape(collectiondescription) +  "</collectiondescription>";

        resultString += "<query>" + System.Security.SecurityElement.Escape(query)  + "</query>";
        resultString += "<resultfields>" + System.Security.SecurityElement.Escape(resultfields) + "</resultfields>";
        resultString += "<resultstart>" + resultstart + "</resultstart>";
        resultString += "<resultend>" + resultend + "</resultend>";
        resultString += "<resultsperpage>" + resultsPerPage + "</resultsperpage>";
        resultString += "<sortorder>" + System.Security.SecurityElement.Escape(sortorder) + "</sortorder>";
        resultString += "<thumbnails>" + System.Security.SecurityElement.Escape(thumbNailsString) + "</thumbnails>";
        resultString += "<indexdirectory>" + System.Security.SecurityElement.Escape(indexDirectory)  + "</indexdirectory>";
        resultString += "<xslfile>" + System.Security.SecurityElement.Escape(xslFile) + "</xslfile>";
        resultString += "</search>";
        
        resultString += "<hits>" + hitcount + "</hits>";

        // The list of all collections is included only when collectionlist is present in the
        // request.
        if (collectionlist != null)
            resultString += getAllCollections();

        // Response.End stops the request here, so nothing below runs for an empty query.
        if (query == "")
        {
            
            resultString += "<searchstatus>blank</searchstatus>";
            resultString += "</searchresults>";
            Response.Write(resultString);
            searcher.Close();
            Response.End();
        }

        // Since resultstart was forced to 1 whenever it exceeded hitcount, this branch is reached
        // only when there are no hits at all.
        if (resultstart > hitcount)
        {
            resultString += "<searchstatus>nomoreresults</searchstatus>";
            resultString += "</searchresults>";
            Response.Write(resultString);
            searcher.Close();
            Response.End();
        }

        resultString += "<searchstatus>success</searchstatus>";
        resultString += "<results>";

        // resultstart and resultend are 1-based and inclusive, so the loop index is 0-based into
        // hits, and row turns it back into a 1-based number.
        for (int i = resultstart-1; i < resultend; i++) {
            Document doc = hits.Doc(i); 

            resultString += "<result>";
            resultString += "<row>" + (i + 1) + "</row>";

                for (int j = 0; j < resultfieldsArray.Length; j++)
                {
                    
                    if (resultfieldsArray[j] == "path") {
                        // path is written twice: URL-encoded, and as upath with every ampersand
                        // removed but otherwise unescaped.
                        resultString = resultString + "<path>" + System.Web.HttpUtility.UrlEncode(doc.Get(resultfieldsArray[j])) + "</path>";
                        resultString = resultString + "<upath>" + doc.Get(resultfieldsArray[j]).Replace("&", "") + "</upath>";
                    }
                    else if (resultfieldsArray[j] == "highlight"){
                        resultString = resultString + "<highlight>" + highlight(doc, Pquery) + "</highlight>";
                    } else if (resultfieldsArray[j] == "thumbnailpath")
                    {
                        // A requested thumbnailpath is left out unless thumbnails are enabled.
                        if (thumbNailsBool) resultString = resultString + "<thumbnailpath>" + System.Web.HttpUtility.UrlEncode(doc.Get(resultfieldsArray[j])) + "</thumbnailpath>";
                    }
                    else if (resultfieldsArray[j] == "title")
                    {
                        string titleString = doc.Get(resultfieldsArray[j]);
                        // A null, empty or single-space title is replaced by the start of
                        // contents: with generatedTitleLength 50, a 120-character body gives its
                        // first 50 characters, and a shorter body is used whole.
                        if (titleString == "" || titleString == " " || titleString == null)
                        {
                            if (doc.Get("contents").Length > generatedTitleLength) 
                                titleString = doc.Get("contents").Substring(0, generatedTitleLength); 
                            else
                                titleString = doc.Get("contents");
                        }
                        resultString = resultString + "<" + resultfieldsArray[j] + ">" + System.Security.SecurityElement.Escape(titleString) + "</"+resultfieldsArray[j]+">";

                    }
                    else
                    {
                        // Any other field is looked up by name and left out only when its stored
                        // value is exactly empty.
                        string docValue = doc.Get(resultfieldsArray[j]);
                        if (docValue != "")
                            resultString = resultString + "<" + XmlConvert.EncodeLocalName(resultfieldsArray[j]) + ">" + System.Security.SecurityElement.Escape(docValue) + "</" + XmlConvert.EncodeLocalName(resultfieldsArray[j]) + ">";
                    }
                    
                    
                }

            resultString += "</result>";
        }
        resultString += "</results>";
        resultString += "</searchresults>";

        Response.Write(resultString);
        
        searcher.Close(); 
        Response.End();
        return;
    }


    /// <summary>
    /// Builds the snippet text for one hit by re-tokenizing its stored contents with the shared
    /// analyzer. QueryScorer favours text with query terms, and SimpleFragmenter cuts the text into
    /// pieces of about highlightLength characters. Analysis stops after
    /// highlightMaxDocBytesToAnalyze, and up to highlightNumFragments of the best pieces are joined
    /// with highlightDelimiter.
    /// </summary>
    private static string highlight(Document doc, Query query) {

            Highlighter highlighter = new Highlighter(new QueryScorer(query));
            highlighter.SetTextFragmenter(new SimpleFragmenter(highlightLength));

            string resultString;
            string text = doc.Get("contents");
            TokenStream tokenStream = analyzer.TokenStream("contents", new System.IO.StringReader(text));

            highlighter.SetMaxDocBytesToAnalyze(highlightMaxDocBytesToAnalyze);
            resultString = highlighter.GetBestFragments(tokenStream, text, highlightNumFragments, highlightDelimiter);

            return resultString;
        
    }

    /// <summary>
    /// Replaces anything already buffered with a small error document carrying the message and zero
    /// hits. Response.End then throws to stop the request, so a caller never continues past the
    /// call.
    /// </summary>
    private void doError(string message, string trace)
    {
        Response.Clear();
        Response.ContentType = "text/xml";

        string resultString = "<?xml version=\"1.0\" encoding=\"utf-8\"?>";
        if (xslFile.ToLower() != "xml") resultString = "<?xml-stylesheet type=\"text/xsl\" href=\"" + System.Security.SecurityElement.Escape(xslFile) + "\" ?>";
        resultString += "<searchresults>";
        resultString += "<searchstatus>error</searchstatus>";
        resultString += "<message>" + message + "</message>";
        resultString += "<hits>0</hits>";
        resultString += "</searchresults>";

        Response.Write(resultString);
        Response.End();
    }
    

    /// <summary>
    /// Loads collections\&lt;id&gt;\config_&lt;id&gt;.xml under the site root and copies its
    /// settings into the page fields. A missing element leaves the empty value set here, or, for
    /// resultsPerPage, the field's current value.
    /// </summary>
    private void lookupCollectionDetails()
    {

        indexDirectory = "";
        xslFile = "";

        string appDir = Server.MapPath("search.aspx");
        appDir = appDir.Substring(0, appDir.IndexOf(System.IO.Path.DirectorySeparatorChar + "search.aspx"));
        
        indexDirectory = "";
        thumbNailsString = "";

        string collectionsDir = appDir + "\\collections\\";
        string configDef = collectionsDir + collectionid + "\\config_" + collectionid + ".xml";
        bool inCollectionsDir = false;
        try
        {
            // GetFullPath resolves any .. in the id before the prefix test, so an id such as
            // ..\other that points outside the collections folder is refused; characters that
            // GetFullPath rejects also count as outside.
            inCollectionsDir = System.IO.Path.GetFullPath(configDef).StartsWith(System.IO.Path.GetFullPath(collectionsDir), StringComparison.OrdinalIgnoreCase);
        }
        catch (Exception)
        {
            inCollectionsDir = false;
        }
        if (!inCollectionsDir)
        {
            // Response.End stops the request here, so the load below never sees a path outside the
            // folder.
            Response.Write("Cannot Load Collection " + HttpUtility.HtmlEncode(collectionid)); Response.End();
        }
        XmlDocument xml = new XmlDocument();
        try
        { xml.Load(configDef); }
        catch (Exception)
        {
            // A missing or malformed file ends the request with the same message.
            Response.Write("Cannot Load Collection " + HttpUtility.HtmlEncode(collectionid)); Response.End();
        }

        XmlNode node;

        // This lookup uses an absolute XPath and the later ones a relative one; from the document
        // node, both reach children of the collection root element.
        node = xml.SelectSingleNode("/collection/indexfolder/text()");
        if (node != null)
            indexDirectory = node.Value;

        node = xml.SelectSingleNode("collection/xslfile/text()");
        if (node != null)
            xslFile = node.Value;

        node = xml.SelectSingleNode("collection/thumbnails/text()");
        if (node != null)
            thumbNailsString = node.Value;

        sortOrder = "";
        node = xml.SelectSingleNode("collection/sortorder/text()");
        if (node != null) sortOrder = node.Value;

        sortType = "";
        node = xml.SelectSingleNode("collection/sorttype/text()");
        if (node != null) sortType = node.Value;

        sortAsc = "";
        node = xml.SelectSingleNode("collection/sortasc/text()");
        if (node != null) sortAsc = node.Value;

        node = xml.SelectSingleNode("collection/collectiondescription/text()");
        if (node != null)
        {
            collectiondescription = node.Value;
        }
        else
        {
            collectiondescription = "";
        }

        node = xml.SelectSingleNode("collection/resultsperpage/text()");
        // A non-numeric resultsperpage value throws out of this method.
        if (node != null)
            resultsPerPage = Convert.ToInt32(node.Value);

        xml = null;
    }
    /// <summary>
    /// Reads licensekey from the site-wide config, locating the site root through collections.aspx
    /// in the same way as the main page.
    /// </summary>
    private string doGetLicenseKey()
    {
        string appDir = HttpContext.Current.Server.MapPath("collections.aspx");
        appDir = appDir.Substring(0, appDir.IndexOf(System.IO.Path.DirectorySeparatorChar + "collections.aspx"));
        string configDef = appDir + "\\config\\tabuladx_config.xml";
        XmlDocument xml = new XmlDocument();
        xml.Load(configDef);
        XmlNode node;
        node = xml.SelectSingleNode("/tabuladx/licensekey");
        return node.InnerText;
    }
    /// <summary>
    /// Same lookup as doGetLicenseKey, returning the defaultcollection text; an absent element
    /// throws, because SelectSingleNode then returns null.
    /// </summary>
    private string doGetDefaultCollection()
    {
        string appDir = HttpContext.Current.Server.MapPath("collections.aspx");
        appDir = appDir.Substring(0, appDir.IndexOf(System.IO.Path.DirectorySeparatorChar + "collections.aspx"));
        string configDef = appDir + "\\config\\tabuladx_config.xml";
        XmlDocument xml = new XmlDocument();
        xml.Load(configDef);
        XmlNode node;
        node = xml.SelectSingleNode("/tabuladx/defaultcollection");
        return node.InnerText;
    }
    // True when folder lies inside the site's collections folder, where the collections keep their indexes.
    private bool isInCollectionsDir(string folder)
    {
        // Both sides go through GetFullPath, so relative parts are resolved before the
        // case-insensitive prefix test, and the trailing separator keeps a sibling such as
        // collections2 from matching.
        string appDir = Server.MapPath("search.aspx");
        appDir = appDir.Substring(0, appDir.IndexOf(System.IO.Path.DirectorySeparatorChar + "search.aspx"));
        return System.IO.Path.GetFullPath(folder).StartsWith(System.IO.Path.GetFullPath(appDir + "\\collections\\"), StringComparison.OrdinalIgnoreCase);
    }
    /// <summary>
    /// Removes every character that XML 1.0 does not allow, keeping tab, newline and carriage
    /// return, and also removes &lt; &gt; &amp; and both quote marks. Surrogate halves fall in the
    /// removed range, so characters outside the basic plane disappear too. For "a&lt;b" followed by
    /// U+0001 and "c", the result is "abc".
    /// </summary>
    public static string stripSpecialXMLCharacters(string s)
    {
        if (s == "") return s;

        
        // The output can only be shorter than the input, so the builder's capacity and its maximum
        // capacity are both the input length.
        StringBuilder sb = new StringBuilder(s.Length, s.Length);
            char[] sc = s.ToCharArray();

            if (String.IsNullOrEmpty(s))
                return string.Empty;

            for (int i = 0; i < sc.Length; i++)
            {
                char c = sc[i];
                bool skip;
                switch (c)
                {
                    case '\t':
                    case '\n':
                    case '\r':
                        skip = false;
                        break;
                    default:
                        // Kept ranges are space to U+D7FF and U+E000 to U+FFFD, so U+0001, U+D800
                        // and U+FFFE, for example, are skipped.
                        skip = (c < ' ' || c > (char)0xD7FF)
                            && (c < (char)0xE000 || c > (char)0xFFFD);
                        break;
                }

                if (!skip)
                {
                    switch (c)
                    {
                        case '<':
                        case '>':
                        case '&':
                        case '\"':
                        case '\'':
                            skip = true;
                            break;
                    }
                }

                if (!skip)
                    sb.Append(c);
            }

            return sb.ToString();
        
        
    }
    /// <summary>
    /// Lists each subfolder of the collections folder as an option. Its value is the folder name,
    /// and its name is the collectionname from that folder's config_&lt;folder&gt;.xml, or
    /// "[Missing Collection Name]" when empty or absent. A subfolder without a loadable config
    /// makes Load throw.
    /// </summary>
    public static string getAllCollections() {

            string resultString = "<allcollections>";

            string appDir = HttpContext.Current.Server.MapPath("collections.aspx");
            // Unlike the other lookups, this cuts before the page name alone, so appDir keeps its
            // trailing separator.
            appDir = appDir.Substring(0, appDir.IndexOf("collections.aspx"));

            string collectionsDir = appDir + "\\collections";
            string[] collectionDirs = System.IO.Directory.GetDirectories(collectionsDir);
            foreach (string currDir in collectionDirs)
            {
                resultString += "<option>";
                string collectionName = System.IO.Path.GetFileName(currDir);

                string configDef = appDir + "\\collections\\" + collectionName + "\\config_" + collectionName + ".xml";
                XmlDocument xml = new XmlDocument();
                xml.Load(configDef);

                XmlNode node;
                string nodeName = "";
                node = xml.SelectSingleNode("/collection/collectionname/text()");
                if (node != null)
                    nodeName = node.Value;
                if (nodeName == "")
                    nodeName = "[Missing Collection Name]";
                xml = null;

                resultString += "<value>" + collectionName + "</value>";
                resultString += "<name>" + System.Security.SecurityElement.Escape(nodeName) + "</name></option>";
            }

            resultString += "</allcollections>";
            return resultString;
    }
}
