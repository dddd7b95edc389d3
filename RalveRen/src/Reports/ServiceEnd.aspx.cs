/*
 * In OnInit this adds two select parameters: the session Operator's CompanyID, and the server's
 * current local time as text formatted by DateTime.Now.ToString() in the current culture. The
 * report query then receives both values before the grid binds.
 */
using System;
using System.Data;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Data.SqlClient;

namespace RalveRen.Reports
{
    public partial class ServiceEnd : System.Web.UI.Page
    {
        protected override void OnInit(EventArgs e)
        {
            base.OnInit(e);

            SqlDataSource1.SelectParameters.Add("CompanyID", DbType.Int32, ((Operator)Session["Operator"]).CompanyID.ToString());
            SqlDataSource1.SelectParameters.Add("CurrentDate", DbType.DateTime, DateTime.Now.ToString());
        }

        protected void Page_Load(object sender, EventArgs e)
        {

        }
    }
}
