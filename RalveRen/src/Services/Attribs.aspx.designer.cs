namespace RalveRen.Services
{
    public partial class Attribs
    {
        protected global::System.Web.UI.HtmlControls.HtmlForm form1;
        protected global::System.Web.UI.WebControls.HyperLink lnkHelp;
        protected global::System.Web.UI.WebControls.HyperLink lnkAdd;
        protected global::System.Web.UI.WebControls.LinkButton lnkDeleteAll;
        protected global::System.Web.UI.WebControls.GridView GridView1;
        protected global::System.Web.UI.WebControls.SqlDataSource SqlDataSource1;
    }
}
