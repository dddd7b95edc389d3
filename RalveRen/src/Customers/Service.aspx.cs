/*
 * Lets the user change a customer's service. The first request shows the current service, end date
 * and balance, and the services list is filtered by the signed-in operator's company. Choosing a
 * service fills its fees and duration, and Refresh adds up the amounts shown. OK computes a new
 * end date, calls Customer.AssignService and registers a call to CloseAndReloadOpener. Hidden
 * fields carry the old and new durations between postbacks.
 */
using System;
using System.Data;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Web.UI.HtmlControls;

namespace RalveRen.Customers
{
    public partial class Service : System.Web.UI.Page
    {
        /// <summary>
        /// Runs in OnInit so that the CompanyID parameter exists before SQLServices is selected.
        /// The operator is loaded once and cached in session for later requests and other pages;
        /// unauthenticated requests get no parameter.
        /// </summary>
        protected override void OnInit(EventArgs e)
        {
            base.OnInit(e);

            if (Page.User.Identity.IsAuthenticated)
            {
                if (Session["Operator"] == null)
                {
                    Operator objOperator = Operator.GetUser(Page.User.Identity.Name);
                    Session["Operator"] = objOperator;
                }
                SQLServices.SelectParameters.Add("CompanyID", DbType.Int32, ((Operator)Session["Operator"]).CompanyID.ToString());
            }
        }

        protected void Page_Load(object sender, EventArgs e)
        {
            // Only the first request loads the current service; postbacks keep the values already
            // shown.
            if (!Page.IsPostBack)
            {
                // Row 0 is read without a count check, so the data source must return a current
                // service row.
                using (DataView dv = (DataView)SQLCurrentService.Select(DataSourceSelectArguments.Empty))
                {
                    lblCurrService.Text = dv.Table.Rows[0]["Name"].ToString();
                    lblEndDate.Text = Convert.ToDateTime(dv.Table.Rows[0]["EndDate"]).ToShortDateString();
                    lblBalance.Text = dv.Table.Rows[0]["Balance"].ToString();
                    // Kept for butOK_Click, where "0" means the new period starts from now instead
                    // of extending the end date shown.
                    hidOldDuration.Value = dv.Table.Rows[0]["Duration"].ToString();
                    drpServices.SelectedValue = dv.Table.Rows[0]["ServiceID"].ToString();
                }
            }
        }

        protected void drpServices_DataBound(object sender, EventArgs e)
        {
            UpdateServiceInfo();
        }

        protected void drpServices_SelectedIndexChanged(object sender, EventArgs e)
        {
            UpdateServiceInfo();
        }

        /// <summary>
        /// Shows the fees and duration of the selected service and returns without changes when the
        /// selected ID is not in the list. It relies on lblCurrService already being filled,
        /// because a blank current service is what makes the signup fee apply.
        /// </summary>
        private void UpdateServiceInfo()
        {
            using (DataView dv = (DataView)SQLServices.Select(DataSourceSelectArguments.Empty))
            {
                // The filter compares against the selected ID, for example "ID = 7".
                dv.RowFilter = "ID = " + drpServices.SelectedValue;
                if (dv.ToTable().Rows.Count == 0)
                {
                    return;
                }

                DataRow dr = dv.ToTable().Rows[0];
                if (lblCurrService.Text == "")
                {
                    lblSignup.Text = dr["SignupFee"].ToString();
                }
                else
                {
                    // A customer who already has a service pays no signup fee. butOK_Click turns
                    // "N/A" into 0, and butRefresh_Click skips it because it does not parse.
                    lblSignup.Text = "N/A";
                }
                lblMonthly.Text = dr["MonthlyFee"].ToString();
                hidNewDuration.Value = dr["Duration"].ToString();
            }
        }

        protected void butRefresh_Click(object sender, EventArgs e)
        {
            // Adds each amount that parses as a decimal and counts the others as 0; for example,
            // usage "10", signup "N/A" and monthly "25" give 35.
            decimal Total = 0;
            decimal Amount = 0;
            if (Decimal.TryParse(txtUsage.Text, out Amount))
            {
                Total += Amount;
            }
            Amount = 0;
            if (Decimal.TryParse(lblSignup.Text, out Amount))
            {
                Total += Amount;
            }
            Amount = 0;
            if (Decimal.TryParse(lblMonthly.Text, out Amount))
            {
                Total += Amount;
            }
            lblTotal.Text = Total.ToString();
        }

        protected void butOK_Click(object sender, EventArgs e)
        {
            // This fixed value is kept when the new service's Duration is "0"; otherwise the end
            // date is computed from a duration in days.
            DateTime dtEndDate = new DateTime(2020, 12, 12);
            if (hidNewDuration.Value != "0")
            {
                if (hidOldDuration.Value == "0")
                {
                    dtEndDate = DateTime.Now.AddDays(Convert.ToInt32(hidNewDuration.Value));
                }
                else
                {
                    // lblEndDate was written with ToShortDateString, and DateTime.Parse reads it
                    // back in the same current culture. For example, a Duration of 30 gives a date
                    // 30 days after the end date shown.
                    dtEndDate = DateTime.Parse(lblEndDate.Text).AddDays(Convert.ToInt32(hidNewDuration.Value));
                }
            }
            // An empty usage box and the "N/A" signup are passed as 0. The customer comes from the
            // CustomerID request value, and the operator is the signed-in user name.
            Customer.AssignService(Convert.ToInt32(Request["CustomerID"]), Convert.ToInt32(drpServices.SelectedValue), 
                Page.User.Identity.Name, Convert.ToInt32(drpPayment.SelectedValue), 
                Convert.ToDecimal(lblSignup.Text.Replace("N/A","0")), Convert.ToDecimal(lblMonthly.Text),
                Convert.ToDecimal(string.IsNullOrEmpty(txtUsage.Text) ? "0" : txtUsage.Text), dtEndDate);
            // OK and Cancel register under the same key "Close". The argument to
            // CloseAndReloadOpener is true only after a service was assigned.
            Page.ClientScript.RegisterStartupScript(GetType(), "Close", "<script>CloseAndReloadOpener(true);</script>");
        }

        protected void butCancel_Click(object sender, EventArgs e)
        {
            Page.ClientScript.RegisterStartupScript(GetType(), "Close", "<script>CloseAndReloadOpener(false);</script>");
        }
    }
}
