/*
 * Shows and edits one collection's settings, or deletes the collection, depending on what was
 * posted. Page_Load checks the session, writes the page head and resolves the collection id to its
 * config file. It refuses any id that is not a direct subfolder of the collections folder. A
 * delete post removes the folder, and a plain view loads the config into the public fields. An
 * update post copies the form into those fields through doUpdate, validates the folders, saves
 * them to the XML config and then reloads it through getConfig. The fields carry values between
 * these stages; list fields are stored semicolon separated and shown one per line.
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

public partial class editcollection : System.Web.UI.Page
{

    /// <summary>
    /// Values shared by doUpdate, getConfig and the page output. Checkbox fields hold true or false
    /// after a post and "checked" after loading a true setting.
    /// </summary>
    public string     collectionName ="";
    public string     collectionid ="";
    public string     folderPaths = "";
    public string     collectionDescription = "";
    public string     filePattern = "";
    public string     indexFolder = "";
    public string     indexBatchSize = "";
    public string     alwaysOptimize = "";
    public string     checkDeleted = "";
    public string     resultsPerPage = "";
    public string     XSLFile = "";
    public string     thumbnails = "";
    public string     thumbnailFolder = "";
    public string     indexLogging = "";
    public string     indexLogFile = "";
    public string     sortOrder = "";
    public string     sortType = "";
    public string     sortAsc = "";
    public string     indexDocInfo = "";
    public string     indexBookmarks = "";
    public string     indexXMP = "";
    public string     indexAnnotations = "";
    public string     XMPFields = "";

    public string collectionDef = "";
    /// <summary>
    /// When set, doUpdate echoes every submitted value into the page before saving.
    /// </summary>
    public static bool debug = false;

    protected void Page_Load(object sender, EventArgs e)
    {

        // Sessions not marked authenticated get a script sending the top frame to the logon view,
        // and Response.End stops the page there.
        bool authenticated = Session["AUTHENTICATED"] == "Y" ? true : false;
        if (!authenticated)
        {
            Response.Write("<SCRIPT>parent.location='main.aspx?mode=logon'</SCRIPT>");
            Response.End();
        }

        // Every field starts empty, so getConfig only has to set values it finds in the file;
        // missing elements leave them empty.
        collectionName = "";
        collectionid = "";
        folderPaths = "";
        collectionDescription = "";
        filePattern = "";
        indexFolder = "";
        indexBatchSize = "";
        alwaysOptimize = "";
        checkDeleted = "";
        resultsPerPage = "";
        XSLFile = "";
        thumbnails = "";
        thumbnailFolder = "";
        indexLogging = "";
        indexLogFile = "";
        sortOrder = "";
        sortType = "";
        sortAsc = "";
        indexDocInfo = "";
        indexBookmarks = "";
        indexXMP = "";
        indexAnnotations = "";
        XMPFields = "";
        collectionDef = "";
       

        // The document head is written straight to the response before any checks, so every alert
        // and redirect below follows it.
        Response.Write("<!DOCTYPE html PUBLIC \"-//W3C//DTD XHTML 1.0 Transitional//EN\" \"http://www.w3.org/TR/xhtml1/DTD/xhtml1-transitional.dtd\">");

        Response.Write("<html xmlns=\"http://www.w3.org/1999/xhtml\" >");
        Response.Write("<head runat=\"server\">");
        Response.Write("<title>Collections</title>");
        Response.Write("<link rel=\"stylesheet\" type=\"text/css\" href=\"style.css\" title=\"1024px style\" media=\"screen,projection\" />");
        Response.Write("</head>");

        // The Request indexer searches the query string, form, cookies and server variables, so
        // the id may arrive by link or by post.
        collectionid = Request["collectionid"] ;

        string update = Request.Form["collectionupdate"];
        string delete = Request.Form["collectiondelete"];

        string collection = System.Web.HttpContext.Current.Server.MapPath("collections.aspx");
        collection = collection.Substring(0, collection.IndexOf(System.IO.Path.DirectorySeparatorChar + "collections.aspx"));

        // For id 12 this is <root>\collections\12\config_12.xml.
        collectionDef = collection + "\\collections\\" + collectionid + "\\config_" + collectionid + ".xml";

        // Rejects an empty id or one such as ..\config that does not resolve to a direct subfolder
        // of collections. The page ends before any file is read or deleted.
        if (!isCollectionFolder(collection + "\\collections", collection + "\\collections\\" + collectionid))
        {
            Response.Write("<script>alert(\"Collection Not Found\"); parent.location=\"main.aspx?mode=collections\";</script>");
            Response.End();
        }

        // A posted delete field, even an empty one, takes priority over an update.
        if (delete != null)
        {
            deleteCollection(collectionid);
            // The alert and the redirect back to the collection list run in the browser after the
            // folder is already gone.
            Response.Write("<script>alert(\"Collection Deleted\"); parent.location=\"main.aspx?mode=collections\";</script>");
            Response.End();
        }
        else if (update == null || update == "")
            getConfig();
        else if (doUpdate() == true)
        {
            // After a successful save the config is reread, so the form shows what was actually
            // written.
            getConfig();
            Response.Write("<SCRIPT>alert('Collection Updated');</SCRIPT>");
        }
        else
        {
            // doUpdate has already written the alert explaining the rejection. The stored config
            // is loaded over the posted values where the file has them.
            getConfig();
        }

    }

    /// <summary>
    /// Removes the whole collection folder, including its index, thumbnails and config. It repeats
    /// the direct-child check so it cannot delete outside the collections folder, even when called
    /// without Page_Load's check.
    /// </summary>
    private void deleteCollection(string collectionid)
    {

        string collection = System.Web.HttpContext.Current.Server.MapPath("collections.aspx");
        collection = collection.Substring(0, collection.IndexOf(System.IO.Path.DirectorySeparatorChar + "collections.aspx"));

        string collectionFolder = collection + "\\collections\\" + collectionid ;
        if (!isCollectionFolder(collection + "\\collections", collectionFolder))
            return;
        System.IO.Directory.Delete(collectionFolder, true);
    }

    /// <summary>
    /// True only when folder resolves to a direct child of collectionsFolder, compared without
    /// case. &lt;root&gt;\collections\12 has file name 12 and parent &lt;root&gt;\collections, so
    /// it is true. &lt;root&gt;\collections\ has an empty file name, and
    /// &lt;root&gt;\collections\..\config has parent &lt;root&gt;, so both are false. Any exception
    /// from path resolution, such as illegal characters, yields false.
    /// </summary>
    internal static bool isCollectionFolder(string collectionsFolder, string folder)
    {
        try
        {
            // The trailing backslash is trimmed because GetDirectoryName returns parent paths
            // without one, and the two must compare equal.
            string baseFull = Path.GetFullPath(collectionsFolder).TrimEnd('\\');
            string full = Path.GetFullPath(folder);
            return Path.GetFileName(full) != "" &&
                String.Equals(Path.GetDirectoryName(full), baseFull, StringComparison.OrdinalIgnoreCase);
        }
        catch (Exception)
        {
            return false;
        }
    }
   

    /// <summary>
    /// Copies the posted form into the fields, checks the folders and writes the values into the
    /// collection's config file. Returns false without saving when the index or thumbnail folder is
    /// missing. Unreachable source folders only raise alerts, and the save still goes ahead.
    /// </summary>
    private bool doUpdate()
    {
        collectionName      = Request.Form["collectionName"];
        indexFolder = Request.Form["indexFolder"];
        // collectionDef was fixed from the checked id in Page_Load. This posted value changes only
        // the field, not which file is written.
        collectionid = Request.Form["collectionid"];
        collectionDescription = Request.Form["collectionDescription"];
        folderPaths = Request.Form["folderPaths"];
        filePattern = Request.Form["filePattern"];
        indexBatchSize = Request.Form["indexBatchSize"];
        resultsPerPage = Request.Form["resultsPerPage"];
        // Browsers leave unchecked checkboxes out of a post, so absence means false and any
        // presence means true.
        alwaysOptimize = Request.Form["alwaysOptimize"] == null ? "false" : "true";
        checkDeleted = Request.Form["checkDeleted"] == null ? "false" : "true";
        XSLFile = Request.Form["XSLFile"];
        thumbnails = Request.Form["thumbnails"] == null ? "false" : "true";
        thumbnailFolder = Request.Form["thumbnailFolder"];
        indexLogging = Request.Form["indexLogging"] == null ? "false" : "true";
        indexLogFile = Request.Form["indexLogFile"];
        sortOrder = Request.Form["sortorder"];
        sortType = Request.Form["sorttype"];
        sortAsc = Request.Form["sortasc"];
        indexDocInfo = Request.Form["indexDocInfo"] == null ? "false" : "true";
        indexBookmarks = Request.Form["indexBookmarks"] == null ? "false" : "true";
        indexXMP = Request.Form["indexXMP"] == null ? "false" : "true";
        indexAnnotations = Request.Form["indexAnnotations"] == null ? "false" : "true";
        XMPFields = Request.Form["XMPFields"];

        // The textarea holds one folder per line, and the lines are joined with semicolons. For
        // example, lines C:\a and D:\b become C:\a;D:\b, the form stored in the config.
        folderPaths = folderPaths.Replace("\r\n", ";");


        // Each listed folder is tested on its own; a missing one produces an alert naming it,
        // encoded for the script string.
        String[] folderList = folderPaths.Split(';');
        for (int folderIndex = 0; folderIndex < folderList.Length; folderIndex++) 
            if (! Directory.Exists(folderList[folderIndex]))
                Response.Write("<script>alert('Cannot Access " + HttpUtility.JavaScriptStringEncode(folderList[folderIndex]) + "\\r\\n\\r\\nIf the folder is a network folder you are advised to install Tabula DX under IIS as described in section 2.7 of the reference guide to enable access to secured resources. You may need to configure the IIS application to run as a suitably privileged user. ');</script>");
        // A missing index or thumbnail folder returns before the config is loaded, so nothing is
        // saved.
        if (!Directory.Exists(indexFolder))
        {
            Response.Write("<script>alert('Index Folder " + HttpUtility.JavaScriptStringEncode(indexFolder) +" Does Not Exist');</script>");
            return false;
        }
        if (!Directory.Exists(thumbnailFolder))
        {
            Response.Write("<script>alert('Thumbnail Folder " + HttpUtility.JavaScriptStringEncode(thumbnailFolder) + " Does Not Exist');</script>");
            return false;
        }


        // Debug output of the submitted values, written only when the static debug flag is set.
        if (debug)
        {
            Response.Write("<BR>collectionName:" + collectionName);
            Response.Write("<BR>indexFolder:" + indexFolder + ":");
            Response.Write("<BR>collectionid:" + collectionid + ":");
            Response.Write("<BR>folderPaths:" + folderPaths + ":");
            Response.Write("<BR>filePattern:" + filePattern + ":");
            Response.Write("<BR>indexBatchSize:" + indexBatchSize + ":");
            Response.Write("<BR>alwaysOptimize:" + alwaysOptimize + ":");
            Response.Write("<BR>checkDeleted:" + checkDeleted + ":");
            Response.Write("<BR>XSLFile:" + XSLFile + ":");
            Response.Write("<BR>thumbnails:" + thumbnails + ":");
            Response.Write("<BR>thumbnailFolder:" + thumbnailFolder + ":");
            Response.Write("<BR>indexLogging:" + indexLogging + ":");
            Response.Write("<BR>indexLogFile:" + indexLogFile + ":");
            Response.Write("<BR>indexDocInfo:" + indexDocInfo + ":");
            Response.Write("<BR>indexXMP:" + indexXMP + ":");
            Response.Write("<BR>indexAnnotations:" + indexAnnotations + ":");
            Response.Write("<BR>XMPFields:" + XMPFields + ":");
        }



        // These elements are overwritten in place; only the three sort settings below are created
        // when absent.
        XmlDocument xmlDoc = new XmlDocument();
        xmlDoc.Load(collectionDef);

        XmlNode node;

        node = xmlDoc.SelectSingleNode("/collection/collectionname");
        node.InnerText = collectionName;

        node = xmlDoc.SelectSingleNode("/collection/collectiondescription");
        node.InnerText = collectionDescription;

        node = xmlDoc.SelectSingleNode("/collection/folderpaths");
        node.InnerText = folderPaths.Replace("\r\n",";");

        node = xmlDoc.SelectSingleNode("/collection/xslfile");
        node.InnerText = XSLFile;

        node = xmlDoc.SelectSingleNode("/collection/filepattern");
        node.InnerText = filePattern;

        node = xmlDoc.SelectSingleNode("/collection/indexfolder");
        node.InnerText = indexFolder;

        node = xmlDoc.SelectSingleNode("/collection/indexbatchsize");
        node.InnerText = indexBatchSize;

        node = xmlDoc.SelectSingleNode("/collection/resultsperpage");
        node.InnerText = resultsPerPage;

        node = xmlDoc.SelectSingleNode("/collection/alwaysoptimize");
        node.InnerText = alwaysOptimize;

        node = xmlDoc.SelectSingleNode("/collection/checkdeleted");
        node.InnerText = checkDeleted;

        node = xmlDoc.SelectSingleNode("/collection/thumbnails");
        node.InnerText = thumbnails;

        node = xmlDoc.SelectSingleNode("/collection/thumbnailfolder");
        node.InnerText = thumbnailFolder;

        node = xmlDoc.SelectSingleNode("/collection/indexlogging");
        node.InnerText = indexLogging;

        node = xmlDoc.SelectSingleNode("/collection/indexlogfile");
        node.InnerText = indexLogFile;

        // A config lacking the sort element gets one appended as the last child of collection. The
        // text then goes into that new element through LastChild, so the append must come first.
        node = xmlDoc.SelectSingleNode("/collection/sortorder");
        if (node != null)
        {
            node.InnerText = sortOrder;
        }
        else
        {
            node = xmlDoc.SelectSingleNode("/collection");
            XmlElement newElem = xmlDoc.CreateElement("sortorder");
            XmlText newText = xmlDoc.CreateTextNode(sortOrder);
            node.AppendChild(newElem);
            node.LastChild.AppendChild(newText);
        }

        // Same create-if-missing handling as sortorder.
        node = xmlDoc.SelectSingleNode("/collection/sorttype");
        if (node != null)
        {
            node.InnerText = sortType;
        }
        else
        {
            node = xmlDoc.SelectSingleNode("/collection");
            XmlElement newElem = xmlDoc.CreateElement("sorttype");
            XmlText newText = xmlDoc.CreateTextNode(sortType);
            node.AppendChild(newElem);
            node.LastChild.AppendChild(newText);
        }
        node = xmlDoc.SelectSingleNode("/collection/sortasc");
        if (node != null)
        {
            node.InnerText = sortAsc;
        }
        else
        {
            node = xmlDoc.SelectSingleNode("/collection");
            XmlElement newElem = xmlDoc.CreateElement("sortasc");
            XmlText newText = xmlDoc.CreateTextNode(sortAsc);
            node.AppendChild(newElem);
            node.LastChild.AppendChild(newText);
        }

        node = xmlDoc.SelectSingleNode("/collection/indexdocinfo");
        node.InnerText = indexDocInfo;

        node = xmlDoc.SelectSingleNode("/collection/indexbookmarks");
        node.InnerText = indexBookmarks;

        node = xmlDoc.SelectSingleNode("/collection/indexannotations");
        node.InnerText = indexAnnotations;

        node = xmlDoc.SelectSingleNode("/collection/indexxmp");
        node.InnerText = indexXMP;

        // XMP field names are stored semicolon separated, like the folder list.
        node = xmlDoc.SelectSingleNode("/collection/xmpfields");
        node.InnerText = XMPFields.Replace("\r\n", ";");

        // Saved before returning true; the caller then rereads this file through getConfig.
        xmlDoc.Save(collectionDef);
        if (debug)
        {
            string testres;

            testres = "<?xml version=\"1.0\" encoding=\"utf-8\" ?>\n";


            testres += "<collection>\n";
            testres += "<collectionid>" + collectionid + "</collectionid>\n";
            testres += "<collectionname>" + collectionid + "</collectionname>\n";
            testres += "<collectionstatus>" + collectionid + "</collectionid>\n";
            testres += "<collectionid>" + collectionid + "</collectionid>\n";
            testres += "<collectionid>" + collectionid + "</collectionid>\n";
            testres += "<collectionid>" + collectionid + "</collectionid>\n";
            testres += "<collectionid>" + collectionid + "</collectionid>\n";
            testres += "<collectionid>" + collectionid + "</collectionid>\n";
            testres += "<collectionid>" + collectionid + "</collectionid>\n";
            testres += "<collectionid>" + collectionid + "</collectionid>\n";
            testres += "<collectionid>" + collectionid + "</collectionid>\n";
            testres += "<collectionid>" + collectionid + "</collectionid>\n";
            testres += "<collectionid>" + collectionid + "</collectionid>\n";
            testres += "<collectionid>" + collectionid + "</collectionid>\n";
  
            testres += "</collection>\n";

        }

        return true;
    }

    /// <summary>
    /// Loads the collection config into the fields for display. Values are read through text()
    /// nodes, which are null when an element is missing or empty, so such fields keep their earlier
    /// value.
    /// </summary>
    private void getConfig()
    {
        XmlDocument xmlDoc = new XmlDocument();
        xmlDoc.Load(collectionDef);
        XmlNode node;


        node = xmlDoc.SelectSingleNode("/collection/collectionname/text()");
        if (node != null) collectionName = node.Value;
        node = xmlDoc.SelectSingleNode("/collection/folderpaths/text()");
        if (node != null)
        {
            folderPaths = node.Value;
            // Semicolons become newlines so each folder shows on its own line in the form;
            // doUpdate turns line breaks back into semicolons on save.
            folderPaths = folderPaths.Replace(";", "\n");
        }
        else
            folderPaths = "";

        node = xmlDoc.SelectSingleNode("/collection/collectiondescription/text()");
        if (node != null) collectionDescription = node.Value;
        node = xmlDoc.SelectSingleNode("/collection/filepattern/text()");
        if (node != null) filePattern = node.Value;
        node = xmlDoc.SelectSingleNode("/collection/indexfolder/text()");
        if (node != null) indexFolder = node.Value;
        node = xmlDoc.SelectSingleNode("/collection/indexbatchsize/text()");
        if (node != null) indexBatchSize = node.Value;
        node = xmlDoc.SelectSingleNode("/collection/resultsperpage/text()");
        if (node != null) resultsPerPage = node.Value;

        node = xmlDoc.SelectSingleNode("/collection/xslfile/text()");
        if (node != null) XSLFile = node.Value;
        node = xmlDoc.SelectSingleNode("/collection/thumbnailfolder/text()");
        if (node != null) thumbnailFolder = node.Value;

        // The XMP list follows the same round trip as the folder list and is set empty when
        // absent.
        node = xmlDoc.SelectSingleNode("/collection/xmpfields/text()");
        if (node != null)
        {
            XMPFields = node.Value;
            XMPFields = XMPFields.Replace(";", "\n");
        }
        else
            XMPFields = "";

        node = xmlDoc.SelectSingleNode("/collection/indexlogfile/text()");
        if (node != null) indexLogFile= node.Value;

        // Sort settings may be absent from a config, since doUpdate creates them only on save; the
        // fields then stay as they were.
        node = xmlDoc.SelectSingleNode("/collection/sortorder/text()");
        if (node != null) sortOrder = node.Value;
        node = xmlDoc.SelectSingleNode("/collection/sorttype/text()");
        if (node != null) sortType = node.Value;
        node = xmlDoc.SelectSingleNode("/collection/sortasc/text()");
        if (node != null) sortAsc = node.Value;

        node = xmlDoc.SelectSingleNode("/collection/alwaysoptimize/text()");
        // A checkbox field becomes "checked" only when the stored text is true, in any case.
        // Otherwise it keeps its earlier value: empty on a plain view, "false" after a post.
        if (node != null && (node.Value.ToLower() == "true"))  alwaysOptimize= "checked";
        node = xmlDoc.SelectSingleNode("/collection/checkdeleted/text()");
        if (node != null && (node.Value.ToLower() == "true")) checkDeleted = "checked";
        node = xmlDoc.SelectSingleNode("/collection/thumbnails/text()");
        if (node != null && (node.Value.ToLower() == "true")) thumbnails = "checked";
        node = xmlDoc.SelectSingleNode("/collection/indexlogging/text()");
        if (node != null && (node.Value.ToLower() == "true")) indexLogging = "checked";




        node = xmlDoc.SelectSingleNode("/collection/indexdocinfo/text()");
        if (node != null && (node.Value.ToLower() == "true")) indexDocInfo = "checked";
        node = xmlDoc.SelectSingleNode("/collection/indexxmp/text()");
        if (node != null && (node.Value.ToLower() == "true")) indexXMP = "checked";
        node = xmlDoc.SelectSingleNode("/collection/indexbookmarks/text()");
        if (node != null && (node.Value.ToLower() == "true")) indexBookmarks= "checked";
        node = xmlDoc.SelectSingleNode("/collection/indexannotations/text()");
        if (node != null && (node.Value.ToLower() == "true")) indexAnnotations = "checked";

    }


}
