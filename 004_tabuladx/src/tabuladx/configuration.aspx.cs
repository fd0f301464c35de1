/*
 * Serves the admin settings page and also declares an empty page class, searchall. A visitor whose
 * session is not marked authenticated is sent back to the logon view; otherwise the page writes
 * its own HTML head and works on the site config file. On a posted update, doUpdate writes the
 * form values into the XML, encrypting non-empty passwords, then doValidate checks the license key
 * and doGet reads everything back, so the public fields show what was stored. On a plain visit,
 * doGet runs first, so doValidate checks the stored key. The public fields carry values between
 * these methods.
 */
using System;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Web.UI.HtmlControls;
using System.Xml;

namespace tabuladx
{
    public partial class searchall : System.Web.UI.Page
    {
        protected void Page_Load(object sender, EventArgs e)
        {

        }
    }

}

public partial class configuration : System.Web.UI.Page
{
    public string productVersion = "1.20.90315.01";
    public string appDir;
    public string configDef;
    public string licenseKey;
    public string adminPassword;
    public string indexUsername;
    public string indexUserPassword;
    public string keyMessage;
    public string defaultCollection;

    protected void Page_Load(object sender, EventArgs e)
    {

        // This local hides the public appDir field, which is not set anywhere in this class.
        string appDir;
        bool isAuthenticated = Session["AUTHENTICATED"] == "Y" ? true : false;
        if (isAuthenticated == false)
        {
            // The script moves the parent window to the logon view, and Response.End stops the
            // request so nothing below runs.
            Response.Write("<SCRIPT>parent.location='main.aspx?mode=logon'</SCRIPT>");
            Response.End();
        }

        appDir = HttpContext.Current.Server.MapPath("collections.aspx");
        appDir = appDir.Substring(0, appDir.IndexOf(System.IO.Path.DirectorySeparatorChar + "collections.aspx"));
        configDef = appDir + "\\config\\tabuladx_config.xml";

        Response.Write("<!DOCTYPE html PUBLIC \"-//W3C//DTD XHTML 1.0 Transitional//EN\" \"http://www.w3.org/TR/xhtml1/DTD/xhtml1-transitional.dtd\">");
        Response.Write("<html xmlns=\"http://www.w3.org/1999/xhtml\" >");
        Response.Write("<head runat=\"server\">");
        Response.Write("<title>Collections</title>");
        Response.Write("<link rel=\"stylesheet\" type=\"text/css\" href=\"style.css\" title=\"1024px style\" media=\"screen,projection\" />");
        Response.Write("</head>");

        // Form values are null on a plain GET; doGet then overwrites all of them from the file.
        licenseKey = Request.Form["licensekey"];
        adminPassword = Request.Form["adminpassword"];
        indexUsername = Request.Form["indexusername"];
        indexUserPassword = Request.Form["indexuserpassword"];
        defaultCollection = Request.Form["defaultcollection"];

        if (Request.Form["action"] == "update")
        {
            doUpdate();
            
            doValidate();

            doGet();
        }
        else
        {
            doGet();
            doValidate();
        }
    }

    private void doValidate()
    {
        // The check's message lands in keyMessage, and KeyValidate also updates the static maxDocs
        // and hasLimit.
        bool isValidLicense = tabuladx.license.KeyValidate(licenseKey, ref keyMessage);
    }
    private void doUpdate()
    {
        XmlDocument xml = new XmlDocument();
        xml.Load(configDef);
        XmlNode node;
        node = xml.SelectSingleNode("/tabuladx/licensekey");
        node.InnerText = licenseKey;
        node = xml.SelectSingleNode("/tabuladx/adminpassword");
        // An empty password is stored as empty text rather than encrypted, which is what the main
        // page takes as no admin password.
        if (adminPassword == "") node.InnerText = ""; else node.InnerText = tabuladx.Crypto.EncryptData(adminPassword, "ADMIN_PASSWORD_KEY_PLACEHOLDER");
        node = xml.SelectSingleNode("/tabuladx/indexusername");
        node.InnerText = indexUsername;
        node = xml.SelectSingleNode("/tabuladx/indexuserpassword");
        if (indexUserPassword == "") node.InnerText = ""; else node.InnerText = tabuladx.Crypto.EncryptData(indexUserPassword, "INDEX_PASSWORD_KEY_PLACEHOLDER");

        try
        {
            // When the file has no defaultcollection element, SelectSingleNode returns null, the
            // InnerText assignment throws, and the catch appends a new element to the root
            // instead.
            node = xml.SelectSingleNode("/tabuladx/defaultcollection");
            node.InnerText = defaultCollection;
        }
        catch (Exception)
        {
            XmlNode addElement = xml.CreateNode(XmlNodeType.Element, "defaultcollection", "");
            addElement.InnerText = defaultCollection;
            XmlElement root = xml.DocumentElement;
            root.AppendChild(addElement);
        }
        
        // Saving rewrites the whole file at configDef.
        xml.Save(configDef);
        Response.Write("<script>alert('Settings Updated');</script>");
    }
    private void doGet()
    {
        XmlDocument xml = new XmlDocument();
        xml.Load(configDef);
        XmlNode node;
        node = xml.SelectSingleNode("/tabuladx/licensekey");
        licenseKey = node.InnerText;
        node = xml.SelectSingleNode("/tabuladx/adminpassword");
        // Passwords are stored encrypted and shown decrypted; an empty stored value stays empty
        // without calling DecryptData.
        if (node.InnerText == "") adminPassword = ""; else adminPassword = tabuladx.Crypto.DecryptData(node.InnerText, "ADMIN_PASSWORD_KEY_PLACEHOLDER");
        node = xml.SelectSingleNode("/tabuladx/indexusername");
        indexUsername = node.InnerText;
        node = xml.SelectSingleNode("/tabuladx/indexuserpassword");
        if (node.InnerText == "") indexUserPassword = ""; else indexUserPassword = tabuladx.Crypto.DecryptData(node.InnerText, "INDEX_PASSWORD_KEY_PLACEHOLDER");

        try
        {
            // An absent element makes InnerText throw on null, and the catch falls back to
            // collection 1001.
            node = xml.SelectSingleNode("/tabuladx/defaultcollection");
            defaultCollection = node.InnerText;
        }
        catch (Exception)
        {
            defaultCollection = "1001";
        }



    }
}
