/*
 * Code-behind for a page whose load handler is empty, so it adds no server-side behaviour.
 */
using System;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Xml.XPath;
using System.Web.Caching;

public partial class calendar : System.Web.UI.Page {
    protected void Page_Load(object sender, EventArgs e)
    {
        
    }
}
