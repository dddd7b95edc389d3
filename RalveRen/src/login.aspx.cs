/*
 * Handles sign-in. Every load, including postbacks, signs out any forms-authentication ticket. The
 * login button looks up the Operator by user ID, compares the password text case-sensitively, and
 * rejects disabled users. It then stores the Operator in the session and issues the forms ticket,
 * which is persistent when Remember is checked.
 */
using System;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Data.SqlClient;

namespace RalveRen
{
    public partial class login : System.Web.UI.Page
    {
        protected void Page_Load(object sender, EventArgs e)
        {
            txtUserID.Focus();

            FormsAuthentication.SignOut();
        }

        protected void butLogin_Click(object sender, EventArgs e)
        {
            if (!Page.IsValid)
            {
                return;
            }

            Operator user = null;

            try
            {
                user = Operator.GetUser(txtUserID.Text);
            }
            catch (Exception ex)
            {
                // Lookup failures are shown to the user as the exception's message instead of
                // propagating.
                lblMessage.Text = ex.Message;
                return;
            }

            if (user == null || !user.Password.Equals(txtPassword.Text) || user.IsDisabled)
            {
                lblMessage.Text = "Invalid UserID and/or Password, or User Disabled.";
                return;
            }

            Session["Operator"] = user; 

            FormsAuthentication.RedirectFromLoginPage(txtUserID.Text, chkRemember.Checked);
        }
    }
}
