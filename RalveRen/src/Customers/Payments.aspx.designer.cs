namespace RalveRen.Customers
{
    public partial class Payments
    {
        protected global::System.Web.UI.HtmlControls.HtmlForm form1;
        protected global::System.Web.UI.WebControls.HyperLink lnkHelp;
        protected global::System.Web.UI.WebControls.GridView grdPayments;
        protected global::System.Web.UI.WebControls.SqlDataSource SqlDataSource1;
    }
}
