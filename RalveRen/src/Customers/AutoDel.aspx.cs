/*
 * Deletes every customer of the signed-in operator's company whose first and last names match the
 * typed patterns, along with their Usage, Logins, Payments and CustomAttribs rows. btnSubmit_Click
 * builds the SQL batch from two radio lists and runs it through SQLHelper, then sends the browser
 * back to default.aspx.
 */
using System;
using System.Data.SqlClient;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;

namespace RalveRen.Customers
{
    public partial class AutoDel : Page
    {
        protected void Page_Load(object sender, EventArgs e)
        {

        }

        protected void btnSubmit_Click(object sender, EventArgs e)
        {
            // With '%' removed, the typed text adds no '%' wildcard of its own, so the kind of
            // match comes only from optFirst and optLast.
            txtFirstName.Text = txtFirstName.Text.Replace("%", "");
            txtLastName.Text = txtLastName.Text.Replace("%", "");

            // One empty box is allowed and matches any name in that field. For example, an empty
            // first name, last name "Sm" and item 0 in both lists give FName LIKE '%' AND LName
            // LIKE 'Sm%'.
            if (txtFirstName.Text == "" && txtLastName.Text == "")
            {
                lblMessage.Visible = true;
                lblMessage.Text = "Must specify at least one of the First Name or Last Name.";
                return;
            }

            // The matching IDs are collected once into the temp table so that every DELETE below
            // acts on the same set. Session["Operator"] must hold an Operator here.
            var query = " Select ID Into #tmpAutoDelete From Customers "
                      + " WHERE CompanyID = " + ((Operator)Session["Operator"]).CompanyID.ToString() + " AND FName LIKE ";
            // Each list adds one LIKE form: item 0 is starts-with, item 1 is ends-with and item 2
            // is contains. For example, "Jo" with item 2 gives FName LIKE '%' + 'Jo' + '%'.
            if (optFirst.Items[0].Selected) query += "@FirstName + '%'";
            if (optFirst.Items[1].Selected) query += "'%' + @FirstName";
            if (optFirst.Items[2].Selected) query += "'%' + @FirstName + '%'";
            query += " AND LName Like ";
            if (optLast.Items[0].Selected) query += "@LastName + '%'";
            if (optLast.Items[1].Selected) query += "'%' + @LastName";
            if (optLast.Items[2].Selected) query += "'%' + @LastName + '%'";

            // Rows in Usage, Logins, Payments and CustomAttribs are removed before the Customers
            // rows, and the temp table is dropped last, all in the same batch.
            query += " DELETE FROM [Usage] WHERE CustomerID IN (Select ID From #tmpAutoDelete) "
                   + " DELETE FROM [Logins] WHERE CustomerID IN (Select ID From #tmpAutoDelete) "
                   + " DELETE FROM [Payments] WHERE CustomerID IN (Select ID From #tmpAutoDelete) "
                   + " DELETE FROM [CustomAttribs] WHERE CustomerID IN (Select ID From #tmpAutoDelete) "
                   + " DELETE FROM [Customers] WHERE ID IN (Select ID From #tmpAutoDelete) "
                   + " DROP TABLE #tmpAutoDelete";

            var parameters = new SqlParameter[]
            {
                new SqlParameter("@FirstName", txtFirstName.Text),
                new SqlParameter("@LastName", txtLastName.Text)
            };

            try
            {
                SQLHelper.ExecuteNonQuery(Utility.GetConnectionString(), query, parameters);
            }
            catch (Exception ex)
            {
                // Server.Transfer ends the current request, so the redirect script below is
                // registered only when the batch ran without an exception.
                Server.Transfer("../Main/error.aspx?message=" + Server.UrlEncode(ex.Message));
            }

            ClientScript.RegisterStartupScript(GetType(), "redirect", "<script language='javascript'>window.location=\"default.aspx\";</script>");
        }
    }
}
