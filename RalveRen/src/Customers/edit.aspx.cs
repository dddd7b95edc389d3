/*
 * One page both creates and edits a customer. Without an ID in the request it shows a blank form
 * with today's start date and no delete button. With an ID, it fills the form from
 * Customer.GetCustomer on the first request and points the panel's links at that customer's
 * service, payments, attributes and login pages. Saving copies every field back and redirects to
 * this page with the customer's ID; deleting returns to the list.
 */
using System;
using System.Web;

namespace RalveRen.Customers
{
    public partial class edit : System.Web.UI.Page
    {
        protected void Page_Load(object sender, EventArgs e)
        {
            // This runs on every request, postbacks included, so the delete button and links are
            // set up again each time.
            if (string.IsNullOrEmpty(Request["ID"]))
            {
                btnDelete.Visible = false;
                if (!Page.IsPostBack)
                {
                    // Set only on the first request, so a date the user typed is not overwritten
                    // on a postback.
                    txtStartDate.Text = DateTime.Now.ToShortDateString();
                }
                // Returning here skips the panel and its links, which all need a customer ID.
                return;
            }

            string id = Request["ID"];
            // The customer panel is made visible here, so it shows only for a customer that has an
            // ID.
            pnlCustomer.Visible = true;
            lnkService.NavigateUrl = "Service.aspx?CustomerID=" + id;
            lnkPayments.NavigateUrl = "Payments.aspx?CustomerID=" + id;
            lnkAttribs.NavigateUrl = "../Services/Attribs.aspx?CustomerID=" + id;
            lnkAddLogin.NavigateUrl = "editLoginID.aspx?CustomerID=" + id;

            if (!Page.IsPostBack)
            {
                Customer objCustomer = Customer.GetCustomer(Convert.ToInt32(id));
                txtFirstName.Text = objCustomer.FirstName;
                txtMiddleName.Text = objCustomer.MiddleName;
                txtLastName.Text = objCustomer.LastName;
                txtAddress1.Text = objCustomer.Address1;
                txtAddress2.Text = objCustomer.Address2;
                txtCity.Text = objCustomer.City;
                txtState.Text = objCustomer.State;
                txtZIP.Text = objCustomer.ZIP;
                txtPhone.Text = objCustomer.Phone;
                txtFax.Text = objCustomer.Fax;
                txtEmail.Text = objCustomer.Email;
                txtIdentificationNumber.Text = objCustomer.IdentificationNumber;
                // DateTime.MinValue stands for "no birth date" and shows as an empty box;
                // btnSave_Click maps an empty box back to MinValue.
                txtBirthDate.Text = objCustomer.BirthDate == DateTime.MinValue ? "" : objCustomer.BirthDate.ToShortDateString();
                txtStartDate.Text = objCustomer.StartDate.ToShortDateString();
                txtEndDate.Text = objCustomer.EndDate.ToShortDateString();
                txtMaxConn.Text = objCustomer.MaxConn.ToString();
                chkDisable.Checked = objCustomer.Disable;
                chkUseIPPool.Checked = objCustomer.UseIPPool;
                // The service name is HTML-encoded because a Label writes its Text into the page
                // as-is.
                lblService.Text = HttpUtility.HtmlEncode(objCustomer.ServiceName);
                lblBalance.Text = objCustomer.Balance.ToString();
            }
        }

        protected void btnSave_Click(object sender, EventArgs e)
        {
            // The validators must pass before anything is read or saved; on failure the page
            // redisplays with their messages.
            if (!Page.IsValid)
            {
                return;
            }

            Customer objCustomer;
            if (string.IsNullOrEmpty(Request["ID"]))
            {
                objCustomer = new Customer();
                // A new customer belongs to the company of the operator stored in the session.
                objCustomer.CompanyID = ((Operator)Session["Operator"]).CompanyID;
            }
            else
            {
                // An existing customer is reloaded first, so properties this form does not edit
                // keep their stored values.
                objCustomer = Customer.GetCustomer(Convert.ToInt32(Request["ID"]));
            }
            objCustomer.FirstName = txtFirstName.Text;
            objCustomer.MiddleName = txtMiddleName.Text;
            objCustomer.LastName = txtLastName.Text;
            objCustomer.Address1 = txtAddress1.Text;
            objCustomer.Address2 = txtAddress2.Text;
            objCustomer.City = txtCity.Text;
            objCustomer.State = txtState.Text;
            objCustomer.ZIP = txtZIP.Text;
            objCustomer.Phone = txtPhone.Text;
            objCustomer.Fax = txtFax.Text;
            objCustomer.Email = txtEmail.Text;
            objCustomer.IdentificationNumber = txtIdentificationNumber.Text;
            // An empty birth date becomes DateTime.MinValue; the date text is parsed with the
            // current culture, matching the ToShortDateString output used to fill it.
            objCustomer.BirthDate = txtBirthDate.Text == "" ? DateTime.MinValue : Convert.ToDateTime(txtBirthDate.Text);
            objCustomer.StartDate = Convert.ToDateTime(txtStartDate.Text);
            objCustomer.EndDate = Convert.ToDateTime(txtEndDate.Text);
            objCustomer.MaxConn = Convert.ToInt32(txtMaxConn.Text);
            objCustomer.Disable = chkDisable.Checked;
            objCustomer.UseIPPool = chkUseIPPool.Checked;
            objCustomer.Save();
            // This redirects with objCustomer.ID as it stands after Save, so the page reloads as a
            // fresh GET.
            Response.Redirect("edit.aspx?ID=" + objCustomer.ID);
        }

        protected void btnDelete_Click(object sender, EventArgs e)
        {
            // The ID comes from the query string; Response.Redirect then ends the request.
            Customer.Delete(Convert.ToInt32(Request["ID"]));
            Response.Redirect("default.aspx");
        }
    }
}
