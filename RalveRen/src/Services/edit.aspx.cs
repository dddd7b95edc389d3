/*
 * Creates and edits billing services for the company of the operator in the session. On the first
 * request with an ID, it loads the service and sends the user to AccessDenied.aspx if the service
 * belongs to another company. Otherwise it keeps the service ID in view state and fills the form.
 * That view-state ID is the page's shared state: OnPreRender uses it to choose which buttons work
 * and what their popups open, btnSave reloads or creates the service with it and then stores the
 * new ID, and btnDelete deletes by it. The VoIP checkbox decides which price fields are shown.
 */
using System;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Web.UI.HtmlControls;
using System.Data.SqlClient;

namespace RalveRen.Services
{
    public partial class edit : System.Web.UI.Page
    {
        /// <summary>
        /// A page object lives for one request, so s starts as a new Service each time;
        /// btnSave_Click reloads it from the stored ID instead of relying on this field.
        /// </summary>
        protected Service s = new Service();

        protected void Page_Load(object sender, EventArgs e)
        {
 
            if (Page.IsPostBack == false)
            {
                txtName.Focus();
                
                if (!String.IsNullOrEmpty(Request["ID"]))
                {
                    s = Service.GetService(Convert.ToInt32(Request["ID"]));
                    // The redirect ends the request, so nothing of another company's service
                    // reaches the form or the view state.
                    if (s.CompanyID != ((Operator)Session["Operator"]).CompanyID) Response.Redirect("~/AccessDenied.aspx");

                    // Stored so later postbacks know the service without the query string; it is
                    // an int here but a string after saving, and Convert.ToInt32 accepts both.
                    ViewState["ServiceID"] = s.ID;

                    txtName.Text = s.Name;
                    chkIsVoIP.Checked = s.IsVoIP;
                    // "0.####" prints up to four decimals without trailing zeros: 12.5000 becomes
                    // "12.5" and 0 becomes "0".
                    txtSignUpFee.Text = s.SignupFee.ToString("0.####");
                    txtMonthlyFee.Text = s.MonthlyFee.ToString("0.####");
                    txtDuration.Text = s.Duration.ToString();
                    drpDurationType.SelectedValue = s.DurationType;
                    chkActivateOnFirstLogin.Checked = s.Activate_On_First_Login;
                    txtBillingDay.Text = s.BillingDay.ToString();
                    txtMaxConnections.Text = s.MaxConn.ToString();
                    txtMaxLogin.Text = s.MaxLogin.ToString();
                    chkDisable.Checked = s.Disable;
                    drpEAPType.SelectedValue = s.EAPType.ToString();

                    // The billing model goes into the radio list as its enum member name, which
                    // Enum.Parse in btnSave_Click turns back into the enum.
                    radBillingMode.SelectedValue = s.BillingModel.ToString();
                    txtStartTime.Text = s.StartTime;
                    txtEndTime.Text = s.EndTime;
                    txtMinuteFee.Text = s.MinuteFee.ToString("0.####");
                    txtMinTime.Text = s.MinTime.ToString();
                    txtKByteFee.Text = s.KByteFee.ToString("0.####");
                    txtMinuteFee2.Text = s.MinuteFee2.ToString("0.####");
                    txtMinTime2.Text = s.MinTime2.ToString();
                    chkSurcharges.Checked = s.EnableSurcharges;

                    txtFirstCallFee.Text = s.FirstCallFee.ToString("0.####");
                    txtConnectionFee.Text = s.ConnectionFee.ToString("0.####");
                    txtMaintenanceFee.Text = s.MaintenanceFee.ToString("0.####");
                    txtMaintenanceDays.Text = s.MaintenanceDays.ToString();
                }
            }


        }
        /// <summary>
        /// PreRender runs after the click handlers, so the buttons reflect a save made in this same
        /// request, including a newly created ID.
        /// </summary>
        protected override void OnPreRender(EventArgs e)
        {
            base.OnPreRender(e);

            // A VoIP service hides the per-minute fee and the secondary period panel and shows the
            // VoIP prices link instead.
            if (chkIsVoIP.Checked == true)
            {
                lnkVoIPPrices.Visible = true;

                // The prices popup is wired up only once the service has an ID, since
                // VoIPPrices.aspx is opened with that ID.
                if (ViewState["ServiceID"] != null)
                {
                    // The trailing "return false" keeps the browser from following the link after
                    // the popup opens.
                    lnkVoIPPrices.Attributes.Add("onclick", "window.open('VoIPPrices.aspx?ServiceID=" + ViewState["ServiceID"].ToString() 
                        + "','VoIPPrices','width=500,height=500,left=100,top=100');return false");            
                }

                txtMinuteFee.Visible = false;
                pnlSecondary.Visible = false;
            }
            else
            {
                lnkVoIPPrices.Visible = false;
                txtMinuteFee.Visible = true;
                pnlSecondary.Visible = true;
            }

            // A service that is not yet saved has no ID to pass to the attribute and surcharge
            // pages, so those buttons are disabled and delete is hidden.
            if (ViewState["ServiceID"] == null)
            {
                btnDelete.Visible = false;
                btnAttribs.Enabled = false;
                btnSurcharges.Enabled = false;
                btnPeriod1Attribs.Enabled = false;
                btnPeriod2Attribs.Enabled = false;
            }
            else
            {
                btnDelete.Visible = true;
                btnAttribs.Enabled = true;
                btnSurcharges.Enabled = true;
                btnPeriod1Attribs.Enabled = true;
                btnPeriod2Attribs.Enabled = true;

                btnAttribs.Attributes.Add("onclick", "window.open('Attribs.aspx?ServiceID=" + ViewState["ServiceID"].ToString() 
                    + "','CustomAttributes','width=600,height=500,left=100,top=100');return false");

                btnSurcharges.Attributes.Add("onclick", "window.open('Surcharges.aspx?ServiceID=" + ViewState["ServiceID"].ToString()
                    + "','Surcharges','width=600,height=500,left=100,top=100');return false");

                // The two period buttons open Attribs.aspx with PeriodID 1 or 2 in the same named
                // window as the general attributes, so they replace each other rather than
                // stacking.
                btnPeriod1Attribs.Attributes.Add("onclick", "window.open('Attribs.aspx?ServiceID=" + ViewState["ServiceID"].ToString()
                    + "&PeriodID=1','CustomAttributes','width=600,height=500,left=100,top=100');return false");

                btnPeriod2Attribs.Attributes.Add("onclick", "window.open('Attribs.aspx?ServiceID=" + ViewState["ServiceID"].ToString()
                    + "&PeriodID=2','CustomAttributes','width=600,height=500,left=100,top=100');return false");


                // A service that still has customers cannot be deleted; the tooltip explains why
                // the button is disabled.
                if (Service.HasCustomers(Convert.ToInt32(ViewState["ServiceID"])))
                {
                    btnDelete.Enabled = false;
                    btnDelete.ToolTip = "Cannot delete Service. There are Customers assigned to this Service.";
                }
                else
                {
                    // If confirm returns false, the postback and the delete are cancelled.
                    btnDelete.Attributes.Add("onclick", "return confirm (\"Are you sure?\");");
                }
            }
 
        }
        protected void btnSave_Click(object sender, EventArgs e)
        {
            // The validators must pass before any of the text is converted below.
            if (Page.IsValid == false) return;

            // An existing service is reloaded first, so values this form does not edit keep what
            // is stored.
            if (ViewState["ServiceID"] != null)
            {
                s = Service.GetService(Convert.ToInt32(ViewState["ServiceID"]));
            }
            else
            {
                s = new Service();
                // A new service belongs to the company of the operator in the session.
                s.CompanyID = ((Operator)Session["Operator"]).CompanyID;
            }

            s.Name = txtName.Text;
            s.IsVoIP = chkIsVoIP.Checked;
            s.SignupFee = Convert.ToDecimal(txtSignUpFee.Text);
            s.MonthlyFee = Convert.ToDecimal(txtMonthlyFee.Text);
            s.Duration = Convert.ToInt32(txtDuration.Text);
            s.DurationType = drpDurationType.SelectedValue;
            s.Activate_On_First_Login = chkActivateOnFirstLogin.Checked;
            // BillingDay and EAPType are Int16, so Convert.ToInt16 throws an OverflowException for
            // values above 32767.
            s.BillingDay = Convert.ToInt16(txtBillingDay.Text);
            s.MaxConn = Convert.ToInt32(txtMaxConnections.Text);
            s.MaxLogin = Convert.ToInt32(txtMaxLogin.Text);
            s.Disable = chkDisable.Checked;
            s.EAPType = Convert.ToInt16(drpEAPType.SelectedValue);
            // Enum.Parse accepts either a member name or its number as the selected value.
            s.BillingModel = (Service.BillingModeTypes)Enum.Parse(typeof(Service.BillingModeTypes), radBillingMode.SelectedValue);
            s.StartTime = txtStartTime.Text;
            s.EndTime = txtEndTime.Text;
            s.MinuteFee = Convert.ToDecimal(txtMinuteFee.Text);
            s.MinTime = Convert.ToInt32(txtMinTime.Text);
            s.KByteFee = Convert.ToDecimal(txtKByteFee.Text);
            s.MinuteFee2 = Convert.ToDecimal(txtMinuteFee2.Text);
            s.MinTime2 = Convert.ToInt32(txtMinTime2.Text);
            s.EnableSurcharges = chkSurcharges.Checked;
            s.FirstCallFee = Convert.ToDecimal(txtFirstCallFee.Text);
            s.ConnectionFee = Convert.ToDecimal(txtConnectionFee.Text);
            s.MaintenanceFee = Convert.ToDecimal(txtMaintenanceFee.Text);
            s.MaintenanceDays = Convert.ToInt32(txtMaintenanceDays.Text);

            s.Save();

            // Storing the ID makes the rest of this request, and later postbacks, treat the page
            // as editing this service.
            ViewState["ServiceID"] = s.ID.ToString();

            // The Literal writes this markup unencoded, which is what lets the span's styling
            // show.
            litMessage.Text = "<span style='font-weight:bold; color:green;'>Saved successfully.</span>";
        }
        protected void btnDelete_Click(object sender, EventArgs e)
        {
            // Without a stored ID nothing is deleted, but the user is still sent back to the list.
            if (ViewState["ServiceID"] != null)
            {
                Service.Delete(Convert.ToInt32(ViewState["ServiceID"]));
            }

            Response.Redirect("default.aspx");
        }
    }
}
