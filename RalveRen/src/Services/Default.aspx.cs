/*
 * Lists the services of the signed-in operator's company. OnInit adds the CompanyID from the
 * session Operator as a select parameter of the data source, after base.OnInit.
 */
using System;
using System.Data;
using System.Web;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using Label = System.Web.UI.WebControls.Label;

namespace RalveRen.Services
{
    public partial class Default : System.Web.UI.Page
    {
        protected override void OnInit(EventArgs e)
        {
            base.OnInit(e);
            SqlDataSource1.SelectParameters.Add("CompanyID", DbType.Int32, ((Operator)Session["Operator"]).CompanyID.ToString());
        }
        protected void Page_Load(object sender, EventArgs e)
        {

        }
    }
}
