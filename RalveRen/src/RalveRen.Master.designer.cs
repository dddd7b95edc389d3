namespace RalveRen
{
    public partial class RalveRen
    {
        protected global::System.Web.UI.WebControls.ContentPlaceHolder head;
        protected global::System.Web.UI.HtmlControls.HtmlForm form1;
        protected global::System.Web.UI.WebControls.Label lblCompany;
        protected global::System.Web.UI.WebControls.LoginName LoginName1;
        protected global::System.Web.UI.WebControls.LoginStatus LoginStatus1;
        protected global::System.Web.UI.WebControls.Menu TopMenu;
        protected global::System.Web.UI.WebControls.SiteMapDataSource SiteMapDataSource1;
        protected global::System.Web.UI.WebControls.Literal litVersion;
        protected global::System.Web.UI.WebControls.ContentPlaceHolder title;
        protected global::System.Web.UI.WebControls.ContentPlaceHolder help;
        protected global::System.Web.UI.WebControls.ContentPlaceHolder contents;
    }
}
