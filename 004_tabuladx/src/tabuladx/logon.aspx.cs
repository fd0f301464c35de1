/*
 * Checks the administrator password and sets the session flags that the other pages test.
 * Page_Load finds the application root, calls doGet to read the stored password and writes the
 * page head. It then compares the posted password, redirects the top frame to the main page on
 * success, and otherwise marks the session unauthenticated.
 */
using System;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;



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

namespace tabuladx
{
    public partial class logon : System.Web.UI.Page
    {
        /// <summary>
        /// Decrypted admin password; empty means no password is configured.
        /// </summary>
        string adminPassword = "";
        string configDef = "";


        protected void Page_Load(object sender, EventArgs e)
        {
            String fileroot;

            fileroot = System.Web.HttpContext.Current.Server.MapPath("collections.aspx");
            fileroot = fileroot.Substring(0, fileroot.IndexOf(System.IO.Path.DirectorySeparatorChar + "collections.aspx"));

            configDef = fileroot + "\\config\\tabuladx_config.xml";

            doGet();

            Response.Write("<!DOCTYPE html PUBLIC \"-//W3C//DTD XHTML 1.0 Transitional//EN\" \"http://www.w3.org/TR/xhtml1/DTD/xhtml1-transitional.dtd\">");

            Response.Write("<html xmlns=\"http://www.w3.org/1999/xhtml\" >");
            Response.Write("<head runat=\"server\">");
            Response.Write("<title>Collections</title>");
            Response.Write("<link rel=\"stylesheet\" type=\"text/css\" href=\"style.css\" title=\"1024px style\" media=\"screen,projection\" />");
            Response.Write("</head>");


            string password = Request.Form["password"];

            // With no password configured every visitor is authenticated, but LOGGEDIN is set to
            // N; a matching password sets both flags to Y.
            if (adminPassword == "")
            {
                Session["AUTHENTICATED"] = "Y";
                Session["LOGGEDIN"] = "N";
                Response.Write("<SCRIPT>parent.location='main.aspx'</SCRIPT>");
                Response.End();
            }
            else if (password == adminPassword)
            {
                Session["AUTHENTICATED"] = "Y";
                Session["LOGGEDIN"] = "Y";
                Response.Write("<SCRIPT>parent.location='main.aspx'</SCRIPT>");
                Response.End();
            }
            else
            {
                // A wrong or missing password clears AUTHENTICATED. The message appears only when
                // something non-empty was submitted.
                Session["AUTHENTICATED"] = "N";
                if (password != "" && password != null)
                    Response.Write("<B>Incorrect Password</B>");
            }

        }

        /// <summary>
        /// Reads adminpassword from the application config. An empty element means no password;
        /// otherwise the stored text is decrypted with Crypto.DecryptData before Page_Load compares
        /// it with the plain form value.
        /// </summary>
        private void doGet()
        {
            XmlDocument xmlDoc = new XmlDocument();
            xmlDoc.Load(configDef);
            XmlNode node = xmlDoc.SelectSingleNode("/tabuladx/adminpassword");

            if (node.InnerText == "")
                adminPassword = "";
            else
                adminPassword = Crypto.DecryptData(node.InnerText, "ADMIN_PASSWORD_KEY_PLACEHOLDER");
        }

    }
}
