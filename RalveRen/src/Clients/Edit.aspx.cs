/*
 * Sets up one DetailsView according to whether the request carries an ID value. On the first
 * request, Page_Load chooses insert mode when ID is missing or empty and read-only mode otherwise.
 * ItemCreated adds a browser confirm prompt to any Delete link button among the command buttons.
 * The inserted, updated and deleted handlers each send the user back to default.aspx.
 */
using System;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Data.SqlClient;

namespace RalveRen.Clients
{
    public partial class edit : System.Web.UI.Page
    {
        protected void Page_Load(object sender, EventArgs e)
        {
            // The mode is set only on the first request, so on postbacks the DetailsView keeps
            // whatever mode its own command buttons switched it to.
            if (!Page.IsPostBack)
            {
                if (string.IsNullOrEmpty(Request["ID"]))
                {
                    DetailsView1.DefaultMode = DetailsViewMode.Insert;
                }
                else
                {
                    DetailsView1.DefaultMode = DetailsViewMode.ReadOnly;
                    // With an ID present the page shows an existing record, so the generated
                    // Insert button is turned off.
                    DetailsView1.AutoGenerateInsertButton = false;
                }
            }
        }

        protected void DetailsView1_ItemCreated(object sender, EventArgs e)
        {
            if (DetailsView1.FooterRow != null)
            {
                // This runs only once the footer row exists, and then it looks in the first cell
                // of the last data row, where the generated command buttons are expected to be.
                int rowindex = DetailsView1.Rows.Count - 1;
                DetailsViewRow row = DetailsView1.Rows[rowindex];
                DataControlFieldCell cell = (DataControlFieldCell)row.Controls[0];
                foreach (Control control in cell.Controls)
                {
                    LinkButton lb = control as LinkButton;
                    if (lb != null)
                    {
                        if (lb.CommandName == "Delete")
                        {
                            // Returning false from confirm cancels the postback, so the Delete
                            // command runs only if the user clicks OK.
                            lb.OnClientClick = "return confirm('Do you really want to delete this record?');";
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Redirect ends the response, so nothing after this handler renders the DetailsView again.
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
