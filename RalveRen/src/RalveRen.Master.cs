/*
 * Master page that every content page using it relies on for session setup. In OnInit it loads the
 * signed-in Operator into the session once, refuses pages that have no site map node, and
 * redirects to login when no Operator is available. It then copies the Operator's company ID and
 * admin flag into their own session keys. Page_Load shows the company name and the assembly
 * version, and the two menu handlers adjust the data-bound top menu.
 */
using System;
using System.Collections.Generic;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using System.Xml.Linq;
using System.Reflection;

namespace RalveRen
{
    public partial class RalveRen : System.Web.UI.MasterPage
    {
        protected override void OnInit(EventArgs e)
        {
            base.OnInit(e);

            if (Page.User.Identity.IsAuthenticated)
            {
                // The Operator is looked up by the authenticated name only when the session lacks
                // one, so later requests reuse the cached object.
                if (Session["Operator"] == null)
                {
                    Session["Operator"] = Operator.GetUser(Page.User.Identity.Name);
                }

                // A signed-in user is refused any page that has no current site map node.
                if(SiteMap.CurrentNode == null)
                {
                    Response.Redirect("~/AccessDenied.aspx");
                }
            }

            // Anonymous requests, or a lookup that returned null, end here. Because Redirect ends
            // the response, the casts below never see a null Operator.
            if (Session["Operator"] == null)
            {
                Response.Redirect("~/login.aspx");
            }
            Session["OperatorCompany"] = ((Operator)Session["Operator"]).CompanyID;
            Session["OperatorAdmin"] = ((Operator)Session["Operator"]).IsAdmin;
        }

        protected void Page_Load(object sender, EventArgs e)
        {
            Operator o = (Operator)Session["Operator"];
            // A CompanyID of 0 means no company is set up, so a hint is shown in place of a name.
            if (o.CompanyID == 0)
            {
                lblCompany.Text = "No Company has been defined. Please Use settings/Company menu.";
            }
            else
            {
                lblCompany.Text = o.CompanyName;
            }

            Version v = Assembly.GetExecutingAssembly().GetName().Version;

            litVersion.Text = "V " + v.ToString();

            // For user agents containing AppleWebKit after position 0, the browser's control
            // adapters are cleared so controls render without them.
            if (Request.UserAgent != null && Request.UserAgent.IndexOf("AppleWebKit") > 0)
            {
                Request.Browser.Adapters.Clear();
            }
        }

        protected void TopMenu_OnDataBound(object sender, EventArgs e)
        {
            // Items with empty text are collected first and removed afterwards, so that
            // TopMenu.Items is not changed while it is being enumerated.
            List<MenuItem> items = new List<MenuItem>();

            foreach (MenuItem item in TopMenu.Items)
            {
                if (String.IsNullOrEmpty(item.Text))
                {
                    items.Add(item);
                }
            }

            foreach (MenuItem item in items)
            {
                TopMenu.Items.Remove(item);
            }
        }

        /// <summary>
        /// Copies the optional target and separatorImageUrl attributes from each site map node onto
        /// its menu item. When an attribute is absent, the item keeps its default.
        /// </summary>
        protected void TopMenu_MenuItemDataBound(object sender, MenuEventArgs e)
        {
            SiteMapNode node = (SiteMapNode)e.Item.DataItem;

            if (node["target"] != null)
            {
                e.Item.Target = node["target"];
            }

            if (node["separatorImageUrl"] != null)
            {
                e.Item.SeparatorImageUrl = node["separatorImageUrl"];
            }
        }
    }
}
