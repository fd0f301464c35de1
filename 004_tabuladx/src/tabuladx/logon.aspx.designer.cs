namespace tabuladx
{
    public partial class logon
    {
        protected global::System.Web.UI.HtmlControls.HtmlForm form1;
    }
}
