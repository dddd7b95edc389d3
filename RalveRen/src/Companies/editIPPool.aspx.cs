/*
 * Drives a DetailsView that shows one record. On the first load it opens in insert mode when the
 * request has no ID, and read-only otherwise. Each time a row is created, the Delete link gets a
 * confirmation prompt. After an insert or delete, a startup script calls the client function
 * CloseAndReloadOpener with true. The close link passes the page's current postback state to the
 * same function.
 */
using System;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Web.UI.HtmlControls;
using System.Data.SqlClient;


namespace RalveRen.Companies
{
    public partial class editIPPool : System.Web.UI.Page
    {
        protected void Page_Load(object sender, EventArgs e)
        {
            // Mode is chosen only on the first request, so later postbacks keep the mode the
            // control itself switched to.
            if (Page.IsPostBack == false)
            {
                // Request["ID"] looks in the query string, form, cookies and server variables; a
                // missing or empty value means a new record.
                if (String.IsNullOrEmpty(Request["ID"]))
                {
                    DetailsView1.DefaultMode = DetailsViewMode.Insert;
                }
                else
                {
                    DetailsView1.DefaultMode = DetailsViewMode.ReadOnly;
                    // Viewing an existing record offers no link to start adding a different one.
                    DetailsView1.AutoGenerateInsertButton = false;
                }
            }

            // bool.ToString gives "True" or "False", so ToLower is needed for a JavaScript
            // literal; after any postback this renders CloseAndReloadOpener(true);.
            lnkClose.Attributes.Add("onclick", "CloseAndReloadOpener(" + Page.IsPostBack.ToString().ToLower() + ");");
        }
        protected void DetailsView1_ItemCreated(object sender, EventArgs e)
        {
            // Treats the last row as the command row, whose first cell holds the links; with 4
            // rows, rowIndex is 3.
            if (DetailsView1.FooterRow != null && DetailsView1.Rows.Count > 0)
            {
                int rowIndex = DetailsView1.Rows.Count - 1;
                DetailsViewRow myrow = DetailsView1.Rows[rowIndex];
                DataControlFieldCell cell = (DataControlFieldCell)myrow.Controls[0];

                foreach (Control c in cell.Controls)
                {
                    LinkButton lb = c as LinkButton;
                    // If the user cancels the confirm, it returns false and the Delete postback
                    // does not happen.
                    if (lb != null && lb.CommandName == "Delete")
                        lb.OnClientClick = "return confirm('Do you really want to delete this record?');";
                }
            }
        }
        protected void DetailsView1_OnItemInserted(object sender, DetailsViewInsertedEventArgs e)
        {
            Page.ClientScript.RegisterStartupScript(
                    GetType(),
                    "Close",
                    "<script>CloseAndReloadOpener(true);</script>");

        }
        protected void DetailsView1_OnItemDeleted(object sender, DetailsViewDeletedEventArgs e)
        {
            Page.ClientScript.RegisterStartupScript(
                    GetType(),
                    "Close",
                    "<script>CloseAndReloadOpener(true);</script>");

        }
    }
}
