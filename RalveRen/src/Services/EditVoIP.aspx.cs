/*
 * Shows one VoIP price record of a service in a DetailsView: a new record when no ID is given,
 * otherwise read-only. ServiceID is required and is carried into each redirect back to
 * VoIPPrices.aspx, which happens after an insert or a delete. Delete buttons get a browser
 * confirmation.
 */
using System;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;

namespace RalveRen.Services
{
    public partial class EditVoIP : System.Web.UI.Page
    {
        protected void Page_Load(object sender, EventArgs e)
        {
            if (!Page.IsPostBack)
            {
                // Without a ServiceID the page returns to the price list; Response.Redirect ends
                // the request here.
                if (string.IsNullOrEmpty(Request["ServiceID"]))
                {
                    Response.Redirect("VoIPPrices.aspx");
                }
                lnkReturn.NavigateUrl = "VoIPPrices.aspx?ServiceID=" + Request["ServiceID"];
                if (string.IsNullOrEmpty(Request["ID"]))
                {
                    // No ID means a new record, so the view opens in insert mode.
                    DetailsView1.DefaultMode = DetailsViewMode.Insert;
                }
                else
                {
                    DetailsView1.DefaultMode = DetailsViewMode.ReadOnly;
                    DetailsView1.AutoGenerateInsertButton = false;
                }
            }
        }

        protected void DetailsView1_ItemCreated(object sender, EventArgs e)
        {
            if (DetailsView1.FooterRow != null)
            {
                // The command buttons are expected in the first cell of the last row; returning
                // false from confirm cancels the delete postback.
                int RowIndex = DetailsView1.Rows.Count - 1;
                DetailsViewRow row = DetailsView1.Rows[RowIndex];
                DataControlFieldCell cell = (DataControlFieldCell)row.Controls[0];
                foreach (Control ctrl in cell.Controls)
                {
                    LinkButton lb = ctrl as LinkButton;
                    if (lb != null && lb.CommandName == "Delete")
                    {
                        lb.OnClientClick = @"return confirm('Do you really want to delete this record?');";
                    }
                }
            }
        }

        protected void DetailsView1_OnItemInserted(object sender, DetailsViewInsertedEventArgs e)
        {
            Response.Redirect("VoIPPrices.aspx?ServiceID=" + Request["ServiceID"]);
        }

        protected void DetailsView1_OnItemDeleted(object sender, DetailsViewDeletedEventArgs e)
        {
            Response.Redirect("VoIPPrices.aspx?ServiceID=" + Request["ServiceID"]);
        }
    }
}
