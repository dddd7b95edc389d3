/*
 * Page code-behind whose load and refresh handlers are both empty, so a refresh click runs no code
 * here.
 */
using System;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;

namespace RalveRen.Server
{
    public partial class ViewLog : Page
    {
        protected void Page_Load(object sender, EventArgs e)
        {

        }

        protected void butRefresh_Click(object sender, EventArgs e)
        {

        }
    }
}
