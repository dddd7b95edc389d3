/*
 * Bulk-creates customers from one form. The operator enters a serial range, name text, service,
 * balance, dates and login settings, reviews an HTML summary, then confirms. Page_Load sets the
 * company parameter and the default start date. btnSubmit_Click checks the names and builds the
 * summary, btnEdit_Click goes back to the form, and btnContinue_Click inserts one Customers row
 * per serial plus one or two Logins rows. The panels pnlControls, pnlConfirm and pnlResults are
 * switched so that only the current step shows. Each customer insert returns its identity, which
 * CreateLogin uses as the Logins CustomerID.
 */
using System;
using System.Data;
using System.Globalization;
using System.Security.Cryptography;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Web.UI.HtmlControls;
using System.Data.SqlClient;

namespace RalveRen.Customers
{
    public partial class AutoGen : System.Web.UI.Page
    {
        /// <summary>
        /// One shared cryptographic generator for password digits, used by NextRandom across all
        /// requests.
        /// </summary>
        private static readonly RandomNumberGenerator PasswordRandom = new RNGCryptoServiceProvider();

        protected void Page_Load(object sender, EventArgs e)
        {
            // Hidden on every request so a warning from an earlier click does not carry over;
            // btnSubmit_Click shows it again only when a check fails.
            lblMessage.Visible = false;
            if (!Page.IsPostBack)
            {
                // Added only on the first load. The value comes from the Operator object in
                // Session, and if that entry is missing, the member access throws.
                SqlDataSource1.SelectParameters.Add("CompanyID", DbType.Int32, ((Operator)Session["Operator"]).CompanyID.ToString());
                // So current day is selected in the calendar controls.
                txtStartDate.Text = DateTime.Now.ToShortDateString();
            }
        }
        /*
         * Checks if either FirstName or LastName is blank to give a warning.
         * */
        protected void btnSubmit_Click(object sender, EventArgs e)
        {
            // The name that receives the serial may be left empty, but the other name is required:
            // a serial in LastName needs a first name, and a serial in FirstName needs a last
            // name. Any other choice skips the check.
            if (optSerialField.SelectedItem.Value == "LastName")
            {
                if (txtFirstName.Text == "") {
                    lblMessage.Visible = true;
                    lblMessage.Text = "Please enter First Name.";
                    return;
                }
            }
            else if (optSerialField.SelectedItem.Value == "FirstName")
            {
                if (txtLastName.Text == "")
                {
                    lblMessage.Visible = true;
                    lblMessage.Text = "Please enter Last Name.";
                    return;
                }
            }
            // Switches from the entry form to the review step; nothing is written to the database
            // here.
            pnlControls.Visible = false;
            pnlConfirm.Visible = true;
            // Typed values are HTML-encoded before they go into the review markup, so they display
            // as text.
            string s = "<p>Please review the following values you entered:</p>\r\n            Generate Customers with Serial numbers starting at: <b><font color=Blue>" + HttpUtility.HtmlEncode(txtStart.Text) + "</font></b><br>\r\n            Number of Generated Customers: <b><font color=Blue>" + HttpUtility.HtmlEncode(txtCount.Text) + "</font></b>.<br>\r\n            Add the auto-generated serial number to <b><font color=Blue>" + optSerialPos.SelectedItem.Text + "</font></b> of <b><font color=Blue>" + optSerialField.SelectedItem.Text + "</font></b>.<br>\r\n            Generate <b><font color=Blue>" + HttpUtility.HtmlEncode(txtPassLength.Text) + "</font></b> digit random passwords.<br>\r\n            Login ID will be populated with " + optLoginID.SelectedItem.Text + ".<br>";
            s = s + "<br>For all generated Customers:<br>\r\n            First Name will be <b>" + HttpUtility.HtmlEncode(txtFirstName.Text) + "</b>";

            // Describes where the serial goes. ' With ' is added only when fixed text exists, e.g.
            // first name 'Guest' reads 'Guest With Serial Number at the <position> of it', using
            // the radio item text.
            if (optSerialField.SelectedValue == "FirstName")
            {
                if (txtFirstName.Text != "")
                {
                    s += " With ";
                }
                s = s + " Serial Number at the " + optSerialPos.SelectedItem.Text + " of it";
            }
            s = s + ".<br>Last Name will be <b>" + HttpUtility.HtmlEncode(txtLastName.Text) + "</b>";
            if (optSerialField.SelectedValue == "LastName")
            {
                if (txtLastName.Text != "")
                {
                    s += " With ";
                }
                s = s + " Serial Number at the " + optSerialPos.SelectedItem.Text + " of it";
            }

            s = s + ".<br>\r\n            Service assigned to these customers will be: <b>" + HttpUtility.HtmlEncode(drpServices.SelectedItem.Text) + "</b><br>\r\n            Starting Balance (credit) of each customer will be: <b>" + HttpUtility.HtmlEncode(txtBalance.Text) + "</b><br>\r\n            Start Date: <b>" + HttpUtility.HtmlEncode(txtStartDate.Text) + "</b><br>\r\n            Service End Date: <b>" + HttpUtility.HtmlEncode(txtEndDate.Text) + "</b><br>\r\n            Number of concurrent connections for each customer: <b>" + HttpUtility.HtmlEncode(txtMaxCon.Text) + "</b><br>\r\n            <br>\r\n            First Login ID will be <b>" + HttpUtility.HtmlEncode(txtLogin1.Text) + "</b>";

            // For login IDs, the position phrase is shown only when fixed text was entered;
            // optLoginID's text names what is appended.
            if (txtLogin1.Text != "")
            {
                s = s + " With ";
            }
            s = s + " " + optLoginID.SelectedItem.Text;
            if (txtLogin1.Text != "")
            {
                s = s + " at the <b>" + optSerialPos.SelectedItem.Text + "</b> of it";
            }
            s += "<br>";

            // The second login is optional; an empty box means each customer gets only one login.
            if (txtLogin2.Text != "")
            {
                s += "Second LoginID will be <b>" + HttpUtility.HtmlEncode(txtLogin2.Text) + "</b>\r\n                 With " + optLoginID.SelectedItem.Text + " at the <b>" + optSerialPos.SelectedItem.Text + "</b> of it <br>";
            }
            else
            {
                s += "(no Second LoginID)<br>";
            }
            s += "<br><br><b><font color=red>Make sure above information is correct.<br>\r\n                        These values will not be checked for any possible conflicts with existing data.</font></b>";

            litConfirm.Text = s;
        }
        
        /*
         * Display Edit Panel
         * */
        protected void btnEdit_Click(object sender, EventArgs e)
        {
            pnlControls.Visible = true;
            pnlConfirm.Visible = false;
        }

        /// <summary>
        /// Re-reads the form values and writes the data. rs collects HTML messages for skipped
        /// logins and is rendered in red under the summary.
        /// </summary>
        protected void btnContinue_Click(object sender, EventArgs e)
        {
            pnlControls.Visible = false;
            pnlConfirm.Visible = false;
            pnlResults.Visible = true;
            
            string rs = "<br><font color=red>";
            // Convert.ToInt64 throws FormatException on non-numeric text and OverflowException on
            // out-of-range values.
            long startNum = Convert.ToInt64(txtStart.Text);
            long howMany = Convert.ToInt64(txtCount.Text);

            // Runs over consecutive serials, e.g. start 100 and count 3 give 100, 101, 102; a
            // count of 0 or less inserts nothing.
            for (long i = startNum; i <= startNum + howMany - 1; i++)
            {
                string SQL = "Insert Into Customers (FName, MName, LName, Address1, Address2,\r\n                City, State, ZIP, Phone, Fax, Email, IdentificationNumber,\r\n                MaxConn, Disable, Deleted, StartDate, EndDate, CompanyID, \r\n                ServiceID, Balance, Email_Sent, Use_IP_Pool) Values (";
                string FName = txtFirstName.Text;
                if (optSerialField.SelectedValue == "FirstName")
                {
                    if (optSerialPos.SelectedValue == "Beginning")
                    {
                        // Beginning puts the serial first; otherwise it is appended, so 'Guest'
                        // with serial 7 becomes '7Guest' or 'Guest7'.
                        FName = i.ToString() + FName;
                    } else {
                        FName += i.ToString();
                    }
                }
                // Text values pass through SqlQuote so embedded apostrophes stay inside the SQL
                // string literal.
                SQL = SQL + "'" + SqlQuote(FName) + "'";
                // Empty MName.
                SQL += ",''";

                string LName = txtLastName.Text;
                if (optSerialField.SelectedValue == "LastName")
                {
                    if (optSerialPos.SelectedValue == "Beginning")
                    {
                        LName = i.ToString() + LName;
                    } else {
                        LName += i.ToString();
                    }
                }
                SQL = SQL + ",'" + SqlQuote(LName) + "'";

                // Nine empty strings fill Address1 through IdentificationNumber, keeping the
                // values aligned with the column list.
                SQL += ",'','','','','','','','',''";
                // Numeric fields are parsed and printed again, so only numbers reach the SQL.
                // Balance is parsed with the current culture but written with InvariantCulture, so
                // it always uses a dot as the decimal separator. Disable, Deleted, Email_Sent and
                // Use_IP_Pool are 0, and the trailing Select @@IDENTITY returns the new customer's
                // key.
                SQL = SQL + "," + Convert.ToInt32(txtMaxCon.Text).ToString() + ",0,0,'" + SqlQuote(txtStartDate.Text) + "','" + SqlQuote(txtEndDate.Text) + "'," + ((Operator)Session["Operator"]).CompanyID.ToString() + "," + Convert.ToInt32(drpServices.SelectedValue).ToString() + "," + Convert.ToDecimal(txtBalance.Text).ToString(CultureInfo.InvariantCulture) + ",0,0)  Select @@IDENTITY";
                // The identity comes back as a decimal and is turned into text for the Logins
                // insert.
                string identnum = SQLHelper.ExecuteScalar<decimal>(Utility.GetConnectionString(), SQL).ToString();

                // CreateLogin returns an empty string on success or a message when the login ID
                // exists; the customer row stays in place either way.
                rs += CreateLogin(identnum, txtLogin1.Text, i);

                if (txtLogin2.Text != "")
                {
                    rs += CreateLogin(identnum, txtLogin2.Text, i);
                }
            }

            // The count is echoed from the textbox, not from the number of rows inserted.
            string returnMessage = "<b>" + HttpUtility.HtmlEncode(txtCount.Text) + "</b> Customers have been generated Successfully.<br>First Name: ";
            if (optSerialField.SelectedValue == "FirstName")
            {
                // Beginning means the serial comes first, so the name ends with the typed text,
                // e.g. '7Guest' ends with 'Guest'.
                if (optSerialPos.SelectedValue == "Beginning") {
                    returnMessage += " ends with '";
                } else {
                    returnMessage += " starts with '";
                }
            }
            returnMessage = returnMessage + HttpUtility.HtmlEncode(txtFirstName.Text) + "'<br>Last Name: ";
            if (optSerialField.SelectedValue == "LastName")
            {
                if (optSerialPos.SelectedValue == "Beginning")
                {
                    returnMessage += " ends with '";
                } else {
                    returnMessage += " starts with '";
                }
            }
            returnMessage = returnMessage + HttpUtility.HtmlEncode(txtLastName.Text) + "'<br>";
            returnMessage = returnMessage + rs + "</font>";
            litResults.Text = returnMessage;
        }

        /// <summary>
        /// Builds one login for a customer: a random all-digit password, a login ID made from
        /// LoginID plus either the serial or that password, a duplicate check, then the insert.
        /// Returns an HTML message if the login is skipped, otherwise an empty string.
        /// </summary>
        private string CreateLogin(string CustomerID, string LoginID, long Serial)
        {
            string password;
            int j;
            
            // The first digit comes from NextRandom(1, 9), so it is 1 to 8 and never 0. The loop
            // adds digits from 0 to 8 up to the length in txtPassLength, so 6 gives six digits,
            // and a length of 0 or 1 still yields one digit.
            password = NextRandom(1, 9).ToString();
            for (j = 2; j <= Convert.ToInt32(txtPassLength.Text); j++)
            {
                password += NextRandom(0, 9).ToString();
            }

            string LID;
            LID = LoginID;
            // Same position rule as for names: login 'user' with serial 105 gives '105user' at
            // Beginning, otherwise 'user105'. With the password option, the password takes the
            // serial's place.
            if (optLoginID.SelectedValue == "SerialNumber")
            {
                if (optSerialPos.SelectedValue == "Beginning")
                {
                    LID = Serial.ToString() + LID;
                }
                else
                {
                    LID += Serial.ToString();
                }
            }
            else
            {
                if (optSerialPos.SelectedValue == "Beginning")
                {
                    LID = password + LID;
                }
                else
                {
                    LID += password;
                }
            }
            // Checkif LoginID already exists 
            string SQL;
            // An existing row with this ID skips the insert and reports it.
            SQL = "Select Count(*) From Logins Where LoginID = '" + SqlQuote(LID) + "'";
            int iCount = SQLHelper.ExecuteScalar<int>(Utility.GetConnectionString(), SQL);
            if (iCount != 0)
            {
                return "Existing LoginID cannot be re-created: " + HttpUtility.HtmlEncode(LID) + "<br>";
            } 
                
            SQL = "INSERT INTO Logins (CustomerID, LoginID, Password) VALUES ";
            // CustomerID is the identity text from the Customers insert, placed unquoted as a
            // number.
            SQL = SQL + "(" + CustomerID + ",'" + SqlQuote(LID) + "','" + SqlQuote(password) + "')";
            SQLHelper.ExecuteNonQuery(Utility.GetConnectionString(), SQL, null);

            return "";

        }

        /// <summary>
        /// Reads four random bytes as an unsigned integer and maps it by remainder into minValue up
        /// to maxValue - 1, so (0, 9) yields 0 to 8. maxValue must exceed minValue, or the
        /// remainder divides by zero.
        /// </summary>
        private static int NextRandom(int minValue, int maxValue)
        {
            byte[] buffer = new byte[4];
            PasswordRandom.GetBytes(buffer);
            uint value = BitConverter.ToUInt32(buffer, 0);
            return minValue + (int)(value % (uint)(maxValue - minValue));
        }

        /// <summary>
        /// Doubles each single quote so the text can sit inside a quoted SQL literal, e.g. O'Neil
        /// becomes O''Neil; null becomes an empty string.
        /// </summary>
        private static string SqlQuote(string value)
        {
            return value == null ? "" : value.Replace("'", "''");
        }
    }
}
