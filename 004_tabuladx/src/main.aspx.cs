/*
 * Logs a visitor in without a password when the site configuration's admin password is empty.
 * Page_Load works out the config file path and calls doGet, which reports back through the
 * blankAdminPassword field. Sessions already marked authenticated skip the check entirely.
 */
using System;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Xml;

public partial class main : System.Web.UI.Page
{
    bool blankAdminPassword = false;
    string configDef = "";
    string appDir = "";

    protected void Page_Load(object sender, EventArgs e)
    {
        bool isAuthenticated = Session["AUTHENTICATED"] == "Y" ? true : false;
        if (isAuthenticated == false)
        {
            appDir = HttpContext.Current.Server.MapPath("collections.aspx");
            // For a mapped path such as D:\app\collections.aspx this keeps D:\app, the site root
            // that holds the config folder.
            appDir = appDir.Substring(0, appDir.IndexOf(System.IO.Path.DirectorySeparatorChar + "collections.aspx"));
            configDef = appDir + "\\config\\tabuladx_config.xml";
            doGet();
            if (blankAdminPassword) Session["AUTHENTICATED"] = "Y";
        }

    }

    private void doGet()
    {
        XmlDocument xml = new XmlDocument();
        xml.Load(configDef);
        XmlNode node;
        node = xml.SelectSingleNode("/tabuladx/adminpassword");
        if (node.InnerText == "")
            blankAdminPassword = true;
    }
}
