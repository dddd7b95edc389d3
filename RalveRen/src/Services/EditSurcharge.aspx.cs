/*
 * Edits one surcharge of the service named by the ServiceID query value through DetailsView1. With
 * no ID the view opens in insert mode; otherwise it is read-only with the insert button hidden.
 * ItemCreated fills the two type lists from enums and adds a delete confirmation. After an insert
 * or a delete the page returns to Surcharges.aspx for the same service.
 */
using System;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Web.UI.HtmlControls;

namespace RalveRen.Services
{
    public partial class EditSurcharge : System.Web.UI.Page
    {
        protected void Page_Load(object sender, EventArgs e)
        {
            if (!Page.IsPostBack)
            {
                // A request without ServiceID is sent to Surcharges.aspx. Response.Redirect with
                // one argument ends the response, so the code below is not reached.
                if (string.IsNullOrEmpty(Request["ServiceID"]))
                {
                    Response.Redirect("Surcharges.aspx");
                }
                lnkReturn.NavigateUrl = GetRedirectURL();

                if (string.IsNullOrEmpty(Request["ID"]))
                {
                    // No ID means a new surcharge, so the view starts in insert mode.
                    DetailsView1.DefaultMode = DetailsViewMode.Insert;
                }
                else
                {
                    DetailsView1.DefaultMode = DetailsViewMode.ReadOnly;
                    DetailsView1.AutoGenerateInsertButton = false;
                }
            }
        }

        /// <summary>
        /// The body runs only once FooterRow is set. It indexes the fourth row and the last row
        /// directly and assumes both exist.
        /// </summary>
        protected void DetailsView1_ItemCreated(object sender, EventArgs e)
        {
            if (DetailsView1.FooterRow != null)
            {
                // Both lists are looked up in the fourth row. The as-cast yields null when a
                // control is missing, and the Add calls below would then throw.
                DropDownList drpSurchargeType = DetailsView1.Rows[3].FindControl("drpSurchargeType") as DropDownList;
                foreach (Enums.SurchargeType type in Enum.GetValues(typeof(Enums.SurchargeType)))
                {
                    // Each item shows the enum name and stores its integer value as text; for
                    // example, a member with value 2 gets the value "2".
                    drpSurchargeType.Items.Add(new ListItem(type.ToString(), ((int)type).ToString()));
                }
                DropDownList drpEvaluateType = DetailsView1.Rows[3].FindControl("drpEvaluateType") as DropDownList;
                foreach (Enums.EvaluationType type in Enum.GetValues(typeof(Enums.EvaluationType)))
                {
                    drpEvaluateType.Items.Add(new ListItem(type.ToString(), ((int)type).ToString()));
                }
                // Mono binds the rows before ItemCreated, when the lists are still empty: select the stored values here.
                if (DetailsView1.DataItem != null)
                {
                    // The stored value is turned into a string to match the integer strings added
                    // above.
                    drpSurchargeType.SelectedValue = DataBinder.Eval(DetailsView1.DataItem, "SurchargeType").ToString();
                    drpEvaluateType.SelectedValue = DataBinder.Eval(DetailsView1.DataItem, "EvaluateType").ToString();
                }

                // The command buttons sit in the first cell of the last row. The confirm returns
                // false on Cancel, which stops the delete postback.
                int iRowIndex = DetailsView1.Rows.Count - 1;
                DetailsViewRow viewRow = DetailsView1.Rows[iRowIndex];
                DataControlFieldCell cell = (DataControlFieldCell)viewRow.Controls[0];
                foreach (Control c in cell.Controls)
                {
                    LinkButton lb = c as LinkButton;
                    if (lb != null && lb.CommandName == "Delete")
                    {
                        lb.OnClientClick = "return confirm('Do you really want to delete this record?');";
                    }
                }
            }
        }

        /// <summary>
        /// Redirects back to the surcharge list for the same service without inspecting e, as does
        /// the delete handler below.
        /// </summary>
        protected void DetailsView1_OnItemInserted(object sender, DetailsViewInsertedEventArgs e)
        {
            Response.Redirect(GetRedirectURL());
        }

        protected void DetailsView1_OnItemDeleted(object sender, DetailsViewDeletedEventArgs e)
        {
            Response.Redirect(GetRedirectURL());
        }

        /// <summary>
        /// Builds the list URL from the raw ServiceID query value, so the list page receives the
        /// same service the editor was opened for.
        /// </summary>
        private string GetRedirectURL()
        {
            return "Surcharges.aspx?ServiceID=" + Request["ServiceID"];
        }
    }
}
