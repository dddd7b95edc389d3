namespace RalveRen.Customers
{
    public partial class Service
    {
        protected global::System.Web.UI.HtmlControls.HtmlForm form1;
        protected global::System.Web.UI.WebControls.HyperLink lnkHelp;
        protected global::System.Web.UI.WebControls.SqlDataSource SQLCurrentService;
        protected global::System.Web.UI.WebControls.Label lblCurrService;
        protected global::System.Web.UI.WebControls.Label lblEndDate;
        protected global::System.Web.UI.WebControls.HiddenField hidOldDuration;
        protected global::System.Web.UI.WebControls.Label lblBalance;
        protected global::System.Web.UI.WebControls.DropDownList drpServices;
        protected global::System.Web.UI.WebControls.RequiredFieldValidator RequiredFieldValidator1;
        protected global::System.Web.UI.WebControls.SqlDataSource SQLServices;
        protected global::System.Web.UI.WebControls.Label lblSignup;
        protected global::System.Web.UI.WebControls.HiddenField hidNewDuration;
        protected global::System.Web.UI.WebControls.Label lblMonthly;
        protected global::System.Web.UI.WebControls.TextBox txtUsage;
        protected global::System.Web.UI.WebControls.CompareValidator CompareValidator1;
        protected global::System.Web.UI.WebControls.Label lblTotal;
        protected global::System.Web.UI.WebControls.Button butRefresh;
        protected global::System.Web.UI.WebControls.DropDownList drpPayment;
        protected global::System.Web.UI.WebControls.Button butOK;
        protected global::System.Web.UI.WebControls.Button butCancel;
    }
}
