/*
 * Collects first- and last-name search text and opens exportResults.aspx in a new window, with the
 * names and match options in its query string.
 */
using System;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;


namespace RalveRen.Customers
{
    public partial class Export : System.Web.UI.Page
    {
        protected void Page_Load(object sender, EventArgs e)
        {

        }

        protected void btnSubmit_Click(object sender, EventArgs e)
        {
            // Percent signs are removed before the emptiness check, so input of only '%' counts as
            // blank.
            txtFirstName.Text = txtFirstName.Text.Replace("%", "");
            txtLastName.Text = txtLastName.Text.Replace("%", "");

            if (txtFirstName.Text == "" && txtLastName.Text == "")
            {
                lblMessage.Visible = true;
                lblMessage.Text = "Must specify at least one of the First Name or Last Name.";
                return;
            }
            
            // Names are URL-escaped. The options are sent as SelectedIndex, which is -1 when no
            // item is chosen.
            ClientScript.RegisterStartupScript(this.GetType(), "pop", Utility.DisplayNewWindow(
                "exportResults.aspx?fn=" + Uri.EscapeDataString(txtFirstName.Text) + 
                "&fnp=" + optFirst.SelectedIndex + 
                "&ln=" + Uri.EscapeDataString(txtLastName.Text) + 
                "&lnp=" + optLast.SelectedIndex));
        }
    }
}
