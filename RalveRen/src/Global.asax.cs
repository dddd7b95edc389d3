/*
 * Stores the configured connection string in application state at startup. Turns any unhandled
 * error into a redirect to error.aspx that carries the failing URL and the error message; the
 * other handlers are empty.
 */
using System;
using System.Web;
using System.Web.SessionState;

namespace RalveRen
{
	public partial class Global : System.Web.HttpApplication
	{
		protected void Application_Start(Object sender, EventArgs e)
		{
			Application["strConn"] = Utility.GetConnectionString();
		}

		protected void Session_Start(Object sender, EventArgs e)
		{
		}

		protected void Application_BeginRequest(Object sender, EventArgs e)
		{

		}

		protected void Application_AuthenticateRequest(Object sender, EventArgs e)
		{

		}

		protected void Application_Error(Object sender, EventArgs e)
		{
                // GetBaseException follows InnerException to the innermost exception, so the
                // message sent is the underlying one rather than a wrapper's.
                Exception exc = Server.GetLastError().GetBaseException();

                string querystring = "";

                // The URL and message are UrlEncoded so that characters such as & or ? inside them
                // don't break the query string.
                querystring += "?s=" + Server.UrlEncode(Request.Url.ToString());
                if (exc != null)
                {
                    querystring += "&m=" + Server.UrlEncode(exc.Message);
                }

                // Without ClearError, ASP.NET would go on to its own error handling, and the
                // redirect would not be the response.
                Server.ClearError();

                Response.Redirect("~/error.aspx" + querystring);
		}

		protected void Session_End(Object sender, EventArgs e)
		{

		}

		protected void Application_End(Object sender, EventArgs e)
		{

		}
		}
}
