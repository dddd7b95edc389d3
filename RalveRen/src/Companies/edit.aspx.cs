/*
 * Drives a DetailsView that adds a company when the request has no ID and otherwise shows the
 * company with that ID read-only. While the view's rows are built, the Delete link is disabled if
 * Company.HasCustomers or Company.HasServices finds records for this company; otherwise it asks
 * for confirmation first. After any insert, update or delete, the browser is sent back to
 * default.aspx.
 */
using System;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Web.UI.HtmlControls;

namespace RalveRen.Companies
{
    public partial class edit : System.Web.UI.Page
    {
        protected void Page_Load(object sender, EventArgs e)
        {
            // The starting mode is set only on the first request, so postbacks such as switching
            // to edit mode are not forced back to it.
            if (!Page.IsPostBack)
            {
                if (string.IsNullOrEmpty(Request["ID"]))
                {
                    DetailsView1.DefaultMode = DetailsViewMode.Insert;
                    // A new company has no ID yet, so the IP pools panel is hidden while
                    // inserting.
                    pnlIPPools.Visible = false;
                }
                else
                {
                    DetailsView1.DefaultMode = DetailsViewMode.ReadOnly;
                    // An existing company is only viewed or edited here, so the view offers no
                    // insert button.
                    DetailsView1.AutoGenerateInsertButton = false;
                }
            }
        }

        protected void DetailsView1_ItemCreated(object sender, EventArgs e)
        {
            if (DetailsView1.FooterRow != null)
            {
                // The command buttons are looked for in the first cell of the last row; the cast
                // assumes that cell is a DataControlFieldCell.
                int RowIndex = DetailsView1.Rows.Count - 1;
                DetailsViewRow row = DetailsView1.Rows[RowIndex];
                DataControlFieldCell cell = (DataControlFieldCell)row.Controls[0];
                foreach (Control ctrl in cell.Controls)
                {
                    LinkButton lb = ctrl as LinkButton;
                    if (lb != null && lb.CommandName == "Delete")
                    {
                        // Convert.ToInt32 gives 0 for a missing ID, so on an insert this checks
                        // company 0; ID=5 checks company 5.
                        int CompanyID = Convert.ToInt32(Request["ID"]);
                        // Either a customer or a service still tied to the company is enough to
                        // block the delete.
                        if (Company.HasCustomers(CompanyID) || Company.HasServices(CompanyID))
                        {
                            lb.Enabled = false;
                            lb.ToolTip = "Cannot delete Company. There are Customers or Services assigned to this Company.";
                        }
                        else
                        {
                            // When confirm returns false, the postback is cancelled and nothing is
                            // deleted.
                            lb.OnClientClick = @"return confirm('Do you really want to delete this record?');";
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Response.Redirect ends the request here, so no page is rendered after a successful
        /// insert.
        /// </summary>
        protected void DetailsView1_OnItemInserted(object sender, DetailsViewInsertedEventArgs e)
        {
            Response.Redirect("default.aspx");
        }

        protected void DetailsView1_OnItemUpdated(object sender, DetailsViewUpdatedEventArgs e)
        {
            Response.Redirect("default.aspx");
        }

        protected void DetailsView1_OnItemDeleted(object sender, DetailsViewDeletedEventArgs e)
        {
            Response.Redirect("default.aspx");
        }


    }
}
