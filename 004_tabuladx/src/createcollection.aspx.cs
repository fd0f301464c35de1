/*
 * Creates a new numbered collection when the page loads, once the session is marked authenticated.
 * It reads a starting number from the application config and probes the collections folder for the
 * first unused numbered subfolder. It writes that number back to the config and builds the folder
 * tree. It then copies the collection template into a config file filled with the new id, name,
 * folders, status and timestamp. Finally it writes an empty search index so the new collection can
 * be searched at once.
 */
using System;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;

using System.IO;
using System.Xml.XPath;
using System.Xml;
using System.Xml.Schema;

using Lucene.Net;
using Lucene.Net.Search;
using Lucene.Net.QueryParsers;
using Lucene.Net.Index;
using Lucene.Net.Analysis;
using Lucene.Net.Analysis.Standard;
using Lucene.Net.Util;
using Lucene.Net.Documents;

public partial class createcollection : System.Web.UI.Page
{

    protected void Page_Load(object sender, EventArgs e)
    {

        bool authenticated = Session["AUTHENTICATED"] == "Y" ? true : false;
        if (!authenticated)
        {
            Response.Write("<SCRIPT>parent.location='main.aspx?mode=logon'</SCRIPT>");
            Response.End();
        }

        string collection, configDef, configTemplate,configFile;
        string collectionid="";
        int id = 0;
        string collectionFolder;

       

        // Maps a known page to its physical path and cuts off the file name. This leaves the
        // application root, which every config and collection path below is built from.
        collection = System.Web.HttpContext.Current.Server.MapPath("collections.aspx");
        collection = collection.Substring(0, collection.IndexOf(System.IO.Path.DirectorySeparatorChar + "collections.aspx"));

        configDef = collection + "\\config\\tabuladx_config.xml";
        configTemplate = collection + "\\config\\collection_template.xml";

        XmlDocument xmlDoc = new XmlDocument();

        xmlDoc.Load(configDef);
        XmlNode node = xmlDoc.SelectSingleNode("/tabuladx/nextcollectionid");
        collectionid = node.InnerText;
        id = Convert.ToInt32(collectionid);
        id++;
        int maxCollectionID = 10000;

        collectionFolder = collection + "\\collections\\" + collectionid;

        // Probes upward from the stored number. With nextcollectionid 5, folder 5 is tried first;
        // if it exists, id becomes 7 and folder 6 is tried, and so on. id runs one ahead of the
        // folder being probed, hence id - 1. Probing stops at folder 9999 whether or not it
        // exists.
        while (System.IO.Directory.Exists(collectionFolder) && id < maxCollectionID)
        {
            id++;
            collectionFolder = collection + "\\collections\\" + (id - 1).ToString();
        }
        collectionid = (id - 1).ToString();

        // The number stored is the one just used. The next creation starts probing from it and
        // skips it, because its folder now exists.
        node.InnerText = collectionid;
        xmlDoc.Save(configDef);


        System.IO.Directory.CreateDirectory(collectionFolder);
        System.IO.Directory.CreateDirectory(collectionFolder + "\\temp");
        System.IO.Directory.CreateDirectory(collectionFolder + "\\indexlog");
        System.IO.Directory.CreateDirectory(collectionFolder + "\\index");
        System.IO.Directory.CreateDirectory(collectionFolder + "\\thumbnails");

        configFile = collectionFolder + "\\config_" + collectionid + ".xml";

        System.IO.File.Copy(configTemplate, configFile);

        xmlDoc = new XmlDocument();
        xmlDoc.Load(configFile);

        node = xmlDoc.SelectSingleNode("/collection/collectionid");
        node.InnerText = collectionid;

        node = xmlDoc.SelectSingleNode("/collection/collectionname");
        node.InnerText = "Collection " + collectionid;

        node = xmlDoc.SelectSingleNode("/collection/indexfolder");
        node.InnerText = collectionFolder + "\\index";

        node = xmlDoc.SelectSingleNode("/collection/thumbnailfolder");
        node.InnerText = collectionFolder + "\\thumbnails";

        node = xmlDoc.SelectSingleNode("/collection/collectionstatus");
        node.InnerText = "Created";

        node = xmlDoc.SelectSingleNode("/collection/lastupdated");
        node.InnerText = System.DateTime.Now.ToString("dd-MMM-yyyy HH:mm:ss");
        xmlDoc.Save(configFile);

        doClear(collectionFolder + "\\index");

        Response.Write("<script>alert(\"Collection " + collectionid + " created\"); parent.location=\"main.aspx?mode=collections\";</script>");
        Response.End();
     }


    /// <summary>
    /// Opening a writer with create set to true writes a fresh, empty index into the folder. A
    /// failure is written as text and ends the response.
    /// </summary>
    private void doClear(String indexFolder)
    {
        IndexWriter writer = null;
        try
        {
            writer = new IndexWriter(indexFolder, new StandardAnalyzer(), /*create*/true);
            writer.Close();
        }
        catch (Exception ex)
        {
            Response.Write("Could not Clear Collection [" + ex.Message + "]");
            Response.End();
        }

    }

}
