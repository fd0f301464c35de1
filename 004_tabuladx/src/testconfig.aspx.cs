/*
 * A diagnostic page that checks whether the web application can open a collection's search index.
 * After the session check and page head, it takes the first subfolder of the collections folder
 * and reads that collection's index folder from its config. It opens the index with a Lucene
 * reader and reports either the document count or the error, with a hint about the process's
 * privileges.
 */
using System;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.IO;
using System.Xml.XPath;


using System.Xml;
using System.Xml.Schema;
using System.Diagnostics;

using Lucene.Net;
using Lucene.Net.Search;
using Lucene.Net.QueryParsers;
using Lucene.Net.Index;
using Lucene.Net.Analysis;
using Lucene.Net.Analysis.Standard;
using Lucene.Net.Util;
using Lucene.Net.Documents;

public partial class test : System.Web.UI.Page
{
    /// <summary>
    /// Set by lookupCollectionDetails and opened by doCollections; it stays empty if no collection
    /// or index setting is found.
    /// </summary>
    public string indexFolder = "";


    protected void Page_Load(object sender, EventArgs e)
    {
        // Sessions not marked authenticated are sent to the logon view before anything else is
        // written.
        bool authenticated = Session["AUTHENTICATED"] == "Y" ? true : false;
        if (!authenticated)
        {
            Response.Write("<SCRIPT>parent.location='main.aspx?mode=logon'</SCRIPT>");
            Response.End();
        }

        Response.Write("<!DOCTYPE html PUBLIC \"-//W3C//DTD XHTML 1.0 Transitional//EN\" \"http://www.w3.org/TR/xhtml1/DTD/xhtml1-transitional.dtd\">");

        Response.Write("<html xmlns=\"http://www.w3.org/1999/xhtml\" >");
        Response.Write("<head runat=\"server\">");
        Response.Write("<title>Collections</title>");
        Response.Write("<link rel=\"stylesheet\" type=\"text/css\" href=\"style.css\" title=\"1024px style\" media=\"screen,projection\" />");
        Response.Write("</head>");


        Response.Write("Testing Installation Access to Collections...");

        doCollections();
    }


    private void doCollections()
    {
        string      collection;
        string      collectionsFolder;
        string[]    collections;
        string      collectionid = "";
       string collectionDef;
 

        collection = System.Web.HttpContext.Current.Server.MapPath("collections.aspx");
        // The cut is made at the page name itself, so the root keeps its trailing separator.
        collection = collection.Substring(0, collection.IndexOf("collections.aspx"));

        collectionsFolder = collection + "\\collections";
        collections = System.IO.Directory.GetDirectories(collectionsFolder);
        // The break means only the first directory returned by GetDirectories is tested.
        foreach (string collectionEntry in collections)
        {
            collectionid = System.IO.Path.GetFileName(collectionEntry);
            collectionDef = collection + "\\collections\\" + collectionid + "\\config_" + collectionid + ".xml";
            lookupCollectionDetails(collectionid, collectionDef);
            break;
        }


     
        Response.Write("<BR><BR>Testing accessing to Collection : " + collectionid);
        int docCount = 0;
        // With no collections, indexFolder is empty and opening fails, so the catch block shows
        // the error.
        try
        {
            IndexReader reader = IndexReader.Open(indexFolder);
            // MaxDoc counts document slots, including deleted documents not yet merged away.
            docCount = reader.MaxDoc();
            Response.Write("<BR><BR>Access OK - Collection contains " + docCount + " documents.");
            reader.Close();
        }
        catch (Exception ex)
        {
            Response.Write("<BR>Access Problem<BR>" + ex.Message + "<BR>" + ex.StackTrace);
            Response.Write("<BR><BR>*** This may be due to the web application not running with sufficient privilege ***");
            Response.Write("<BR><BR>*** Please ensure that the application is running with integrated authentication or with a more privileged anonymous user configuration ***");
        }
    }


    /// <summary>
    /// Reads only the index folder. The relative path, taken from the document node, selects the
    /// same element as /collection/indexfolder.
    /// </summary>
    private void lookupCollectionDetails(string collectionid, string collectionDef)
    {
        XmlDocument xmlDoc = new XmlDocument();
        xmlDoc.Load(collectionDef);
        XmlNode node;


        node = xmlDoc.SelectSingleNode("collection/indexfolder/text()");
        if (node != null) indexFolder = node.Value;


        xmlDoc = null;



    }

}
