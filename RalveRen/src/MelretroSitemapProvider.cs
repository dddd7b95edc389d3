/*
 * Extends the XML site map provider so that node visibility follows the session Operator. Nodes
 * without roles are shown to everyone, nodes listing "admin" in any letter case are shown only to
 * admins, and nodes that list only other roles are shown to no one.
 */
using System;
using System.Web;
using System.Web.Configuration;
using System.Data.SqlClient;

namespace RalveRen
{
    public class MelretroSitemapProvider : System.Web.XmlSiteMapProvider
    {
        public override bool IsAccessibleToUser(HttpContext context, System.Web.SiteMapNode node)
        {
            bool bRet = (node.Roles.Count == 0);
            if (!bRet)
            {
                bool admin = ((Operator)context.Session["Operator"]).IsAdmin;

                foreach (string s in node.Roles)
                {
                    if (s.Equals("admin", StringComparison.InvariantCultureIgnoreCase))
                    {
                        bRet = admin;
                        break;
                    }
                }
            }

            return bRet;
        }
    }
}
