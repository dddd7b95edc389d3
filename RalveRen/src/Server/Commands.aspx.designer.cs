namespace RalveRen.Server
{
    public partial class Commands
    {
        protected global::System.Web.UI.WebControls.HyperLink lnkHelp;
        protected global::System.Web.UI.WebControls.Panel pnlDefault;
        protected global::System.Web.UI.WebControls.TextBox txtServerName;
        protected global::System.Web.UI.WebControls.Button butChangeServer;
        protected global::System.Web.UI.WebControls.RequiredFieldValidator RequiredFieldValidator1;
        protected global::System.Web.UI.WebControls.Label lblStatus;
        protected global::System.Web.UI.WebControls.Button butRefresh;
        protected global::System.Web.UI.WebControls.Button butStart;
        protected global::System.Web.UI.WebControls.Button butStop;
        protected global::System.Web.UI.WebControls.Button ButReloadConfig;
        protected global::System.Web.UI.WebControls.Button butReloadClients;
        protected global::System.Web.UI.WebControls.Button butReloadDictionary;
        protected global::System.Web.UI.WebControls.Button butReloadProxy;
        protected global::System.Web.UI.WebControls.Button butClearLog;
        protected global::System.Web.UI.WebControls.Button butViewLog;
        protected global::System.Web.UI.WebControls.Button butNotifications;
        protected global::System.Web.UI.WebControls.Label lblError;
    }
}
