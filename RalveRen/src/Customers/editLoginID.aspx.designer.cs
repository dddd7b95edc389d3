namespace RalveRen.Customers
{
    public partial class editLoginID
    {
        protected System.Web.UI.HtmlControls.HtmlForm form1;
        protected System.Web.UI.WebControls.HyperLink lnkHelp;
        protected System.Web.UI.WebControls.Label lblMessage;
        protected System.Web.UI.WebControls.DetailsView DetailsView1;
        protected System.Web.UI.WebControls.SqlDataSource SqlDataSource1;
        protected System.Web.UI.WebControls.HyperLink lnkClose;
    }
}
