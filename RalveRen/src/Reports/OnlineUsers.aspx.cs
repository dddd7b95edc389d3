/*
 * Shows the current logins in GridView1 with a count, lets the user remove logins by LoginID, and
 * can refresh itself on a timer. The timer is a client script that posts back through lnkRefresh
 * after the number of seconds entered, and it is set up only while the auto-refresh box is
 * checked.
 */
using System;
using System.Data;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Web.UI.HtmlControls;
using System.Text;
using System.Data.SqlClient;

namespace RalveRen.Reports
{
    public partial class OnlineUsers : System.Web.UI.Page
    {
        protected void Page_Load(object sender, EventArgs e)
        {
            if (chkAutorefresh.Checked)
            {
                int Interval = 0;
                Int32.TryParse(txtSeconds.Text, out Interval);
                // Converts seconds to milliseconds, and text that does not parse gives 0. Only
                // intervals above one second start the timer: "5" gives 5000 and refreshes, while
                // "1" gives 1000 and does not.
                Interval = Interval * 1000;
                if (Interval > 1000)
                {
                    SetPageRefresh(Interval);
                }
            }
        }

        protected override void OnPreRender(EventArgs e)
        {
            base.OnPreRender(e);

            lblNumLogins.Text = GridView1.Rows.Count.ToString();
        }

        /// <summary>
        /// Deletes every Connected row with this LoginID, or none when nothing matches, then
        /// rebinds the grid so the removed login is gone from this response.
        /// </summary>
        protected void btnRemove_Click(object sender, EventArgs e)
        {
            string strSQL = "DELETE FROM Connected WHERE LoginID=@LoginID";
            SqlParameter[] Params = new SqlParameter[1];
            Params[0] = new SqlParameter("@LoginID", SqlDbType.NVarChar, 50);
            Params[0].Value = txtLoginID.Text;
            SQLHelper.ExecuteNonQuery(Utility.GetConnectionString(), strSQL, Params);

            GridView1.DataBind();
        }

        /// <summary>
        /// Registers the script under the key refreshscript at most once per request. setTimeout
        /// runs lnkRefresh's postback after Interval milliseconds, so each refreshed page schedules
        /// the next one while the box stays checked.
        /// </summary>
        private void SetPageRefresh(int Interval)
        {
            if (!this.Page.ClientScript.IsStartupScriptRegistered("refreshscript"))
            {
                StringBuilder script = new StringBuilder();
                script.Append("<SCRIPT language=\"JavaScript\">");
                script.Append("\r\n<!--\r\n");
                script.Append("setTimeout(\"" + this.Page.ClientScript.GetPostBackEventReference(lnkRefresh, null) + "\"," + Interval.ToString() + ");");
                script.Append("\r\n//-->\r\n");
                script.Append("</SCRIPT>\r\n");

                this.Page.ClientScript.RegisterStartupScript(this.GetType(), "refreshscript", script.ToString());
            }
        }
    }
}
