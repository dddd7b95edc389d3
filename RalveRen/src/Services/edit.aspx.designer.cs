namespace RalveRen.Services
{
    public partial class edit
    {
        protected System.Web.UI.WebControls.HyperLink lnkHelp;
        protected System.Web.UI.WebControls.Panel Panel1;
        protected System.Web.UI.WebControls.TextBox txtName;
        protected System.Web.UI.WebControls.RequiredFieldValidator RequiredFieldValidator1;
        protected System.Web.UI.WebControls.CheckBox chkIsVoIP;
        protected System.Web.UI.WebControls.TextBox txtSignUpFee;
        protected System.Web.UI.WebControls.CompareValidator CompareValidator1;
        protected System.Web.UI.WebControls.TextBox txtMonthlyFee;
        protected System.Web.UI.WebControls.CompareValidator CompareValidator2;
        protected System.Web.UI.WebControls.TextBox txtDuration;
        protected System.Web.UI.WebControls.DropDownList drpDurationType;
        protected System.Web.UI.WebControls.CompareValidator CompareValidator5;
        protected System.Web.UI.WebControls.CheckBox chkActivateOnFirstLogin;
        protected System.Web.UI.WebControls.RadioButtonList radBillingMode;
        protected System.Web.UI.WebControls.TextBox txtBillingDay;
        protected System.Web.UI.WebControls.CompareValidator CompareValidator6;
        protected System.Web.UI.WebControls.TextBox txtMaxConnections;
        protected System.Web.UI.WebControls.CompareValidator CompareValidator12;
        protected System.Web.UI.WebControls.TextBox txtMaxLogin;
        protected System.Web.UI.WebControls.CompareValidator CompareValidator13;
        protected System.Web.UI.WebControls.CheckBox chkDisable;
        protected System.Web.UI.WebControls.DropDownList drpEAPType;
        protected System.Web.UI.WebControls.Button btnAttribs;
        protected System.Web.UI.WebControls.CheckBox chkSurcharges;
        protected System.Web.UI.WebControls.Button btnSurcharges;
        protected System.Web.UI.WebControls.Panel pnlPrimary;
        protected System.Web.UI.WebControls.TextBox txtStartTime;
        protected System.Web.UI.WebControls.RegularExpressionValidator RegularExpressionValidator1;
        protected System.Web.UI.WebControls.TextBox txtEndTime;
        protected System.Web.UI.WebControls.RegularExpressionValidator RegularExpressionValidator2;
        protected System.Web.UI.WebControls.TextBox txtMinuteFee;
        protected System.Web.UI.WebControls.HyperLink lnkVoIPPrices;
        protected System.Web.UI.WebControls.CompareValidator CompareValidator8;
        protected System.Web.UI.WebControls.TextBox txtMinTime;
        protected System.Web.UI.WebControls.CompareValidator CompareValidator7;
        protected System.Web.UI.WebControls.TextBox txtKByteFee;
        protected System.Web.UI.WebControls.CompareValidator CompareValidator9;
        protected System.Web.UI.WebControls.Button btnPeriod1Attribs;
        protected System.Web.UI.WebControls.Panel pnlSecondary;
        protected System.Web.UI.WebControls.TextBox txtMinuteFee2;
        protected System.Web.UI.WebControls.CompareValidator CompareValidator10;
        protected System.Web.UI.WebControls.TextBox txtMinTime2;
        protected System.Web.UI.WebControls.CompareValidator CompareValidator11;
        protected System.Web.UI.WebControls.Button btnPeriod2Attribs;
        protected System.Web.UI.WebControls.Panel pnlDeductions;
        protected System.Web.UI.WebControls.TextBox txtFirstCallFee;
        protected System.Web.UI.WebControls.CompareValidator CompareValidator4;
        protected System.Web.UI.WebControls.TextBox txtConnectionFee;
        protected System.Web.UI.WebControls.CompareValidator Comparevalidator14;
        protected System.Web.UI.WebControls.TextBox txtMaintenanceFee;
        protected System.Web.UI.WebControls.CompareValidator CompareValidator3;
        protected System.Web.UI.WebControls.TextBox txtMaintenanceDays;
        protected System.Web.UI.WebControls.CompareValidator CompareValidator15;
        protected System.Web.UI.WebControls.Button btnSave;
        protected System.Web.UI.WebControls.Button btnDelete;
        protected System.Web.UI.WebControls.Literal litMessage;
    }
}
