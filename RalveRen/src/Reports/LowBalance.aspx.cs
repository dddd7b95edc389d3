/*
 * Scopes the low-balance report to the operator's company and to the current server time by adding
 * both as select parameters of the page's data source.
 */
using System;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;

namespace RalveRen.Reports
{
    public partial class LowBalance : Page
    {
        protected override void OnInit(EventArgs e)
        {
            base.OnInit(e);
            // These are added in OnInit after base.OnInit, so they are in place before the data
            // source runs its select.
            SqlDataSource1.SelectParameters.Add("CompanyID", System.Data.DbType.Int32, ((Operator)Session["Operator"]).CompanyID.ToString());
            SqlDataSource1.SelectParameters.Add("CurrentDate", System.Data.DbType.DateTime, DateTime.Now.ToString());
        }

        protected void Page_Load(object sender, EventArgs e)
        {
            
        }
    }
}
