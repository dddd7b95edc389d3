/*
 * Lists custom attributes and deletes them in bulk. On the first request, Page_Load passes the
 * current query string on to the add link and puts a browser confirm on the delete-all link.
 * lnkDeleteAll_Click deletes the rows selected by whichever of ServiceID, PeriodID and CustomerID
 * the request carries.
 */
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.Text;
using System.Web.UI;
using System.Web.UI.WebControls;

namespace RalveRen.Services
{
    public partial class Attribs : Page
    {
        protected void Page_Load(object sender, EventArgs e)
        {
            if (Page.IsPostBack) return;
            // Forwarding Request.Url.Query lets editAttrib.aspx see the same ServiceID, PeriodID
            // or CustomerID that this list was opened with.
            lnkAdd.NavigateUrl = "editAttrib.aspx" + Request.Url.Query;
            lnkDeleteAll.Attributes.Add("onclick", "return confirm ('Are you sure you want to delete all records?');");
        }

        protected void lnkDeleteAll_Click(object sender, EventArgs e)
        {
            // WHERE 1=1 lets each filter be appended with AND. For example, ServiceID=5 alone
            // deletes that service's rows where PeriodID IS NULL. With none of the three values
            // present, every row with a NULL PeriodID is deleted.
            var sb = new StringBuilder("DELETE FROM CustomAttribs WHERE 1=1 ");
            var parameters = new List<SqlParameter>();
            if (!string.IsNullOrEmpty(Request["ServiceID"]))
            {
                sb.Append(" AND ServiceID = @ServiceID");
                parameters.Add(new SqlParameter("@ServiceID", Request["ServiceID"]));
            }
            if (!string.IsNullOrEmpty(Request["PeriodID"]))
            {
                sb.Append(" AND PeriodID = @PeriodID");
                parameters.Add(new SqlParameter("@PeriodID", Request["PeriodID"]));
            }
            else
            {
                // A missing PeriodID does not widen the match: it limits the delete to rows that
                // have no period.
                sb.Append(" AND PeriodID IS NULL");
            }
            if (!string.IsNullOrEmpty(Request["CustomerID"]))
            {
                sb.Append(" AND CustomerID = @CustomerID");
                parameters.Add(new SqlParameter("@CustomerID", Request["CustomerID"]));
            }

            SQLHelper.ExecuteNonQuery(Utility.GetConnectionString(), sb.ToString(), parameters.ToArray());
        }
    }
}
