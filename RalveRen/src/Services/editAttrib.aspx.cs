/*
 * Shows one custom attribute in a DetailsView for adding, viewing or deleting, then returns to the
 * attribute list. Page_Load chooses insert mode when no ID is given and read-only mode otherwise.
 * ItemCreated fills the evaluation-type drop-down and puts a confirm on the delete button. After
 * an insert or delete, GetRedirectURL rebuilds the list's query string.
 */
using System;
using System.Web.UI;
using System.Web.UI.WebControls;

namespace RalveRen.Services
{
    public partial class EditAttrib : Page
    {
        protected void Page_Load(object sender, EventArgs e)
        {
            if (!Page.IsPostBack)
            {
                // With neither ServiceID nor CustomerID, the user is sent to the list.
                // Response.Redirect ends the request, so the lines below do not run.
                if (string.IsNullOrEmpty(Request["ServiceID"]) && string.IsNullOrEmpty(Request["CustomerID"]))
                {
                    Response.Redirect("Attribs.aspx");
                }

                lnkReturn.NavigateUrl = GetRedirectURL();

                if (string.IsNullOrEmpty(Request["ID"]))
                {
                    DetailsView1.DefaultMode = DetailsViewMode.Insert;
                }
                else
                {
                    DetailsView1.DefaultMode = DetailsViewMode.ReadOnly;
                    // With an existing record the insert button is removed, so the record can be
                    // viewed or deleted but not added again from here.
                    DetailsView1.AutoGenerateInsertButton = false;
                }
            }
        }

        protected void DetailsView1_ItemCreated(object sender, EventArgs e)
        {
            // The method returns early while FooterRow is null, so Rows[3] below is read only once
            // the rows exist.
            if (DetailsView1.FooterRow == null) return;

            // The drop-down is looked up by position. Moving fields in the DetailsView changes
            // which row index 3 refers to.
            var drpEvaluateType = DetailsView1.Rows[3].FindControl("drpEvaluateType") as DropDownList;
            // Each EvaluationType member becomes an item whose text is its name and whose value is
            // its number as a string.
            foreach (Enums.EvaluationType value in Enum.GetValues(typeof(Enums.EvaluationType)))
            {
                drpEvaluateType.Items.Add(new ListItem(value.ToString(), ((int)value).ToString()));
            }
            // Mono binds the rows before ItemCreated, when the list is still empty: select the stored value here.
            if (DetailsView1.DataItem != null) drpEvaluateType.SelectedValue = DataBinder.Eval(DetailsView1.DataItem, "EvaluateType").ToString();

            // The last row holds the command buttons. Only its first cell is searched, and a
            // Delete link found there gets a confirm, so cancelling it stops the postback.
            var rowIndex = DetailsView1.Rows.Count - 1;
            var row = DetailsView1.Rows[rowIndex];
            var cell = (DataControlFieldCell)row.Controls[0];
            foreach (var ctrl in cell.Controls)
            {
                var button = ctrl as LinkButton;
                if (button != null && button.CommandName == "Delete")
                {
                    button.OnClientClick = "return confirm('Do you really want to delete this record?');";
                }
            }
        }

        protected void DetailsView1_OnItemInserted(object sender, DetailsViewInsertedEventArgs e)
        {
            Response.Redirect(GetRedirectURL());
        }

        protected void DetailsView1_OnItemDeleted(object sender, DetailsViewDeletedEventArgs e)
        {
            Response.Redirect(GetRedirectURL());
        }

        /// <summary>
        /// ServiceID takes precedence over CustomerID, and "0" counts as missing. For example,
        /// ServiceID=4&amp;PeriodID=2 gives Attribs.aspx?ServiceID=4&amp;PeriodID=2, while
        /// ServiceID=0&amp;CustomerID=9 gives Attribs.aspx?CustomerID=9. PeriodID is kept only
        /// together with a ServiceID.
        /// </summary>
        private string GetRedirectURL()
        {
            var url = "Attribs.aspx";

            if (!string.IsNullOrEmpty(Request["ServiceID"]) && Request["ServiceID"] != "0")
            {
                url += "?ServiceID=" + Request["ServiceID"];

                if (!string.IsNullOrEmpty(Request["PeriodID"]) && Request["PeriodID"] != "0")
                {
                    url += "&PeriodID=" + Request["PeriodID"];
                }
            }
            else
            {
                url += "?CustomerID=" + Request["CustomerID"];
            }

            return url;
        }
    }
}
