namespace RalveRen.Companies
{
    public partial class editIPPool
    {
        protected System.Web.UI.HtmlControls.HtmlForm form1;
        protected System.Web.UI.WebControls.HyperLink lnkHelp;
        protected System.Web.UI.WebControls.DetailsView DetailsView1;
        protected System.Web.UI.WebControls.SqlDataSource SqlDataSource1;
        protected System.Web.UI.WebControls.HyperLink lnkClose;
    }
}
