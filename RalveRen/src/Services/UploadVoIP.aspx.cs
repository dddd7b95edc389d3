/*
 * Imports a price list for the service named by the ServiceID query value. The uploaded file is
 * read line by line into a dictionary of code and price pairs. Only if every line parses are the
 * service's existing VoIPPrices rows deleted and replaced, all inside one transaction. A bad line
 * or an empty file stops the import with a message and leaves the table unchanged, and after the
 * commit the user is redirected to that service's price page.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Data.SqlClient;
using System.IO;

namespace RalveRen.Services
{
    public partial class UploadVoIP : System.Web.UI.Page
    {
        protected void Page_Load(object sender, EventArgs e)
        {
            if (!Page.IsPostBack)
            {
                // Without a ServiceID there is no service to import for, so the first request is
                // sent back to VoIPPrices.aspx.
                if (string.IsNullOrEmpty(Request["ServiceID"]))
                {
                    Response.Redirect("VoIPPrices.aspx");
                }
            }
        }

        protected void btnUpload_Click(object sender, EventArgs e)
        {
            if (string.IsNullOrEmpty(FileUpload1.FileName))
            {
                return;
            }

            // A selected file with zero bytes gets a message, whereas having no file name at all
            // returns silently.
            if (FileUpload1.FileBytes.Length == 0)
            {
                lblMessage.Text = "Upload file was not provided or file is empty. Please select a valid file.";
                lblMessage.Visible = true;

                return;
            }

            int linenumber = 0;
            string line;
            string command;
            string[] parts;
            
            Dictionary<string, decimal> pricelist = new Dictionary<string, decimal>();

            decimal price;

            SqlParameter[] parameters;

            using (StreamReader reader = new StreamReader(FileUpload1.FileContent))
            {
                while (!reader.EndOfStream)
                {
                    // Single quotes and tabs are stripped before splitting. For example,
                    // '44'<tab>,<tab>0.05 becomes 44,0.05.
                    line = reader.ReadLine().Replace("'", "").Replace("\t", "");

                    linenumber++;

                    parts = line.Split(',');

                    price = 0;

                    // A line is rejected if it does not split into exactly two parts, if its price
                    // fails decimal.TryParse in the current culture, or if its trimmed code
                    // repeats an earlier line. A blank line also fails. The first bad line aborts
                    // the whole import before the database is touched.
                    if (parts.Length != 2 || !decimal.TryParse(parts[1].Trim(), out price) || pricelist.ContainsKey(parts[0].Trim()))
                    {
                        lblMessage.Text = "Invalid file format in line " + linenumber.ToString();
                        lblMessage.Visible = true;

                        return;
                    }

                    pricelist.Add(parts[0].Trim(), price);
                }

                reader.Close();
            }

            command = "";

            using (SqlConnection connection = new SqlConnection(Utility.GetConnectionString()))
            {
                connection.Open();
                SqlTransaction transaction = connection.BeginTransaction();

                // Existing prices are deleted only when there are parsed prices to replace them.
                if (pricelist.Count > 0)
                {
                    command = "Delete From VoIPPrices where ServiceID = @ServiceID";

                    parameters = new SqlParameter[1];

                    parameters[0] = new SqlParameter("@ServiceID", SqlDbType.Int);
                    // The ServiceID text from the query string is assigned to an Int parameter and
                    // converted when the command runs.
                    parameters[0].Value = Request["ServiceID"];

                    SQLHelper.ExecuteNonQuery(transaction, command, parameters);
                }
                else
                {
                    lblMessage.Text = "File was empty.";
                    lblMessage.Visible = true;

                    // Returning here leaves the transaction uncommitted, and disposing the
                    // connection rolls it back.
                    return;
                }

                // Each code gets its own insert on the same transaction. An exception from any
                // insert skips Commit, so the earlier delete is rolled back as well.
                foreach (String s in pricelist.Keys)
                {
                    command = "INSERT INTO VoIPPrices (ServiceID,CountryCode,Price) Values (@ServiceID,@CountryCode,@Price)";

                    parameters = new SqlParameter[3];

                    parameters[0] = new SqlParameter("@ServiceID", SqlDbType.Int);
                    parameters[0].Value = Request["ServiceID"];
                    parameters[1] = new SqlParameter("@CountryCode", SqlDbType.VarChar, 20);
                    parameters[1].Value = s;
                    parameters[2] = new SqlParameter("@Price", SqlDbType.Decimal);
                    parameters[2].Value = pricelist[s];

                    SQLHelper.ExecuteNonQuery(transaction, command, parameters);
                }

                transaction.Commit();
            }

            // This is reached only after Commit and returns the user to the price page for the
            // same service.
            Response.Redirect("VoIPPrices.aspx?ServiceID=" + Request["ServiceID"]);
        }
    }
}
