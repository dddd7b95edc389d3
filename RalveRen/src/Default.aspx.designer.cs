namespace RalveRen
{
    public partial class Default
    {
        protected global::System.Web.UI.WebControls.HyperLink lnkHelp;
        protected global::System.Web.UI.WebControls.LoginName LoginName1;
    }
}
