namespace RalveRen.Clients
{
    public partial class _default
    {
        protected global::System.Web.UI.WebControls.HyperLink lnkHelp;
        protected global::System.Web.UI.WebControls.HyperLink lnkAdd;
        protected global::System.Web.UI.WebControls.DataList dlstCompanies;
        protected global::System.Web.UI.WebControls.SqlDataSource SqlDataSource1;
    }
}
