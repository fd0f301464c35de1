/*
 * Builds the collections list page. After the session check it writes the page head and a table
 * header. doCollections then walks each subfolder of the application's collections folder and
 * passes that folder's config_<id>.xml path to lookupCollectionDetails. lookupCollectionDetails
 * reads the name, status, document count, last update and log file path, and writes one table row.
 * All output goes through Response.Write, so the page order is simply the order of the calls.
 */
using System;
using System.Xml;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.IO;


public partial class collections : System.Web.UI.Page
{
    protected void Page_Load(object sender, EventArgs e)
    {
        bool loggedIn = (Session["AUTHENTICATED"] == "Y");
        if (loggedIn == false)
        {
            // A request without the flag gets a script that sends the parent frame to the logon
            // mode, and Response.End stops the rest of the page from rendering.
            Response.Write("<SCRIPT>parent.location='main.aspx?mode=logon'</SCRIPT>");
            Response.End();
        }


        // start rendering page

        Response.Write(@"<!DOCTYPE html PUBLIC ""-//W3C//DTD XHTML 1.0 Transitional//EN"" ""http://www.w3.org/TR/xhtml1/DTD/xhtml1-transitional.dtd""><html xmlns=""http://www.w3.org/1999/xhtml"" >");
        Response.Write(@"<head runat=""server"">");
        Response.Write(@"<title>Collections</title>");
        Response.Write(@"<link rel=""stylesheet"" type=""text/css"" href=""style.css"" title=""1024px style"" media=""screen,projection"" />");

        Response.Write(@"</head>");

        Response.Write("<a href=\"createcollection.aspx\" ><img src=img/createnewcoll.gif></a><BR><BR>");

        Response.Write("<table cellspacing=6><TR>");
        Response.Write("<th>Collection Name</th><th>Status</th><th>Last Updated</th>");
        // Rows are written between the header row's open TR and the closing tags below, and each
        // row brings its own tr tags.
        doCollections();
        Response.Write("</TR></TABLE>");
    }

    private static void doCollections()
    {
        // list collections 


        String appDir = HttpContext.Current.Server.MapPath("collections.aspx");
        // Cuts the page name off its physical path to leave the application folder with its
        // trailing separator, e.g. C:\site\collections.aspx becomes C:\site\.
        appDir = appDir.Substring(0, appDir.IndexOf(@"collections.aspx"));


        String path = appDir + @"\collections";
        String collectionid;
        String collectionDef;

        // Each subfolder name is used as a collection id, and its config_<id>.xml must exist
        // inside it because lookupCollectionDetails loads it without checking.
        String[] arrFolder = Directory.GetDirectories(path);
        foreach (string folderFull in arrFolder)
        {
            collectionid = Path.GetFileName(folderFull);


            collectionDef = appDir + @"\collections\" + collectionid + @"\config_" + collectionid + ".xml";
            lookupCollectionDetails(collectionid, collectionDef);
        }
    }



    // Look up XML config file for the collection to find the name
    private static void lookupCollectionDetails(String collectionid, String collectionDef)
    {
        String collectionName = "";
        String collectionStatus = "";
        String numDocuments = "";
        String lastUpdated = "";
        String lastLogFile = "";

        XmlDocument doc = new XmlDocument();
        doc.Load(collectionDef);


        XmlNode node = doc.SelectSingleNode("/collection/collectionname/text()");
        if (node != null) collectionName = node.Value;
        // An empty or absent name element becomes the bracketed placeholder, so the row still has
        // a link to click.
        if(collectionName == "") collectionName = "[Missing Collection Name]";

        node = doc.SelectSingleNode("collection/collectionstatus/text()");
        if (node != null) collectionStatus = node.Value;

        node = doc.SelectSingleNode("collection/numdocuments/text()");
        if (node != null) numDocuments = node.Value;

        node = doc.SelectSingleNode("collection/lastupdated/text()");
        if (node != null) lastUpdated = node.Value;
        node = doc.SelectSingleNode("collection/lastlogfile/text()");
        if (node != null) lastLogFile = node.Value;


        HttpContext.Current.Response.Write("<tr>");
        HttpContext.Current.Response.Write("");
        HttpContext.Current.Response.Write("<td width=200><a target=_parent href=main.aspx?mode=editcollection&collectionid=" + collectionid + ">" + collectionName + " </a></td>");
        // numdocuments must hold integer text; the {0:n0} format adds group separators, so 12345
        // shows as 12,345 under an en-US culture.
        HttpContext.Current.Response.Write("<td valign=top width=200>" + collectionStatus + " - " + string.Format("{0:n0}", Convert.ToInt32(numDocuments)) + " docs" );
        if (collectionStatus == "Indexing")
        {
            HttpContext.Current.Response.Write("<img style='vertical-align:top' width=18 height=18 src=img/anim.gif>");
  
            // When any collection is indexing, the browser reloads the list every 15 seconds so
            // status and counts stay current; the header is appended once per indexing row.
            HttpContext.Current.Response.AppendHeader("Refresh", "15");

        }
        HttpContext.Current.Response.Write("</td>");
        // The stored log path goes to render.aspx as txt, which serves it only if it matches some
        // collection's lastlogfile entry.
        HttpContext.Current.Response.Write("<td><a target=_blank href='render.aspx?txt=" + lastLogFile + "'>Log : " + lastUpdated + "</a></td></tr>");

        

        doc = null;
    }



}
