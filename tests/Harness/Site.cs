/*
 * Drives the web site over HTTP the way a browser session would, for tests. A static initializer
 * first probes the site's port and, when nothing accepts a connection, runs the start script from
 * the solution's top directory. Each Site instance keeps its own cookies, so a login made through
 * Login carries over to that instance's later requests. Get and Post both go through Send, which
 * records the final address and HTML. Post rebuilds the form from that stored HTML, so it needs an
 * earlier Get or Post on the same instance.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Net.Sockets;
using System.Text.RegularExpressions;
using System.Web;

namespace TestHarness
{
    /// <summary>A browser session on the running site (run.sh start, started here when nothing answers).</summary>
    public class Site
    {
        public static readonly string Url = "http://127.0.0.1:" + (Environment.GetEnvironmentVariable("WEB_PORT") ?? "8080") + "/";
        /// <summary>
        /// The value is never read; the field only makes StartSite run once, when the class is
        /// initialized, which is before any request is sent.
        /// </summary>
        static readonly object started = StartSite();
        readonly HttpClient client;

        /// <summary>The address of the page last received, and its HTML.</summary>
        public Uri Address { get; private set; }
        /// <summary>
        /// Post parses the form out of this HTML; it is null until the first Get or Post.
        /// </summary>
        public string Html { get; private set; }

        /// <summary>The site's own database (the connection string of web.config).</summary>
        public static string DbConnectionString
        {
            get
            {
                var config = File.ReadAllText(Path.Combine(Db.Top, "RalveRen/src/web.config"));
                // Takes the first double-quoted connectionString attribute in the file; with none
                // present, the group is unmatched and the result is an empty string.
                return Regex.Match(config, "connectionString=\"([^\"]*)\"").Groups[1].Value;
            }
        }

        public Site()
        {
            // The session and login cookies stay with this client, and HttpClientHandler follows
            // redirects by default, so a redirect after a save or login lands on the target page.
            client = new HttpClient(new HttpClientHandler { CookieContainer = new CookieContainer() });
        }

        static object StartSite()
        {
            // If the TCP connection succeeds, the site already answers; only a SocketException
            // leads to the start script.
            try { new TcpClient("127.0.0.1", new Uri(Url).Port).Close(); }
            catch (SocketException)
            {
                // Blocks until the script exits, so the first request comes after it.
                Process.Start(new ProcessStartInfo("sh", "run.sh start") { WorkingDirectory = Db.Top, UseShellExecute = false }).WaitForExit();
            }
            return true;
        }

        /// <summary>Logs in through login.aspx; the page reached is in Html.</summary>
        public static Site Login(string userId, string password)
        {
            var site = new Site();
            // The GET loads the login form whose hidden fields Post copies back.
            site.Get("login.aspx");
            site.Post("butLogin", new Dictionary<string, string> { { "txtUserID", userId }, { "txtPassword", password } });
            return site;
        }

        public string Get(string path)
        {
            // Paths resolve against the last page's address, so "edit.aspx" sent from
            // /Customers/default.aspx becomes /Customers/edit.aspx, while a leading slash resolves
            // from the site root.
            return Send(new HttpRequestMessage(HttpMethod.Get, new Uri(Address ?? new Uri(Url), path)));
        }

        /// <summary>Posts the current page's form back with its fields changed; button is the name of the submit
        /// button pressed, or the control whose postback (__doPostBack(target, argument)) is wanted; fileField names
        /// a file input that uploads fileText.</summary>
        public string Post(string button, IDictionary<string, string> fields = null, string argument = null, string fileField = null, string fileText = null)
        {
            var form = new Dictionary<string, string>();
            foreach (Match m in Regex.Matches(Html, "<input[^>]*>", RegexOptions.IgnoreCase))
            {
                string type = Attr(m.Value, "type") ?? "text", name = Attr(m.Value, "name");
                // Nameless inputs, buttons and file inputs are skipped, so the only button sent is
                // the one added below.
                if (name == null || type == "submit" || type == "image" || type == "button" || type == "file") continue;
                // Unchecked checkboxes and radios are left out; a checked checkbox with no value
                // posts "on", as a browser does.
                if ((type == "checkbox" || type == "radio") && !Regex.IsMatch(m.Value, "checked", RegexOptions.IgnoreCase)) continue;
                form[name] = Attr(m.Value, "value") ?? (type == "checkbox" ? "on" : "");
            }
            foreach (Match m in Regex.Matches(Html, "<select[^>]*name=\"([^\"]*)\"[^>]*>(.*?)</select>", RegexOptions.IgnoreCase | RegexOptions.Singleline))
            {
                var options = Regex.Matches(m.Groups[2].Value, "<option[^>]*>", RegexOptions.IgnoreCase).Cast<Match>().Select(o => o.Value).ToList();
                // Uses the option marked selected, or else the first option, which is what a
                // browser submits when none is marked.
                var selected = options.FirstOrDefault(o => o.Contains("selected")) ?? options.FirstOrDefault();
                if (selected != null) form[HttpUtility.HtmlDecode(m.Groups[1].Value)] = Attr(selected, "value");
            }
            foreach (Match m in Regex.Matches(Html, "<textarea[^>]*name=\"([^\"]*)\"[^>]*>(.*?)</textarea>", RegexOptions.IgnoreCase | RegexOptions.Singleline))
                form[HttpUtility.HtmlDecode(m.Groups[1].Value)] = HttpUtility.HtmlDecode(m.Groups[2].Value);
            // When the name belongs to a submit or image input, it is posted as a pressed button;
            // otherwise it becomes __EVENTTARGET, the way __doPostBack sends a control's postback.
            if (Regex.IsMatch(Html, "<input[^>]*name=\"" + Regex.Escape(button) + "\"[^>]*type=\"(submit|image)\"|<input[^>]*type=\"(submit|image)\"[^>]*name=\"" + Regex.Escape(button) + "\"", RegexOptions.IgnoreCase))
                form[button] = "x";
            else
            {
                form["__EVENTTARGET"] = button;
                form["__EVENTARGUMENT"] = argument ?? "";
            }
            // Caller fields go in last, so they override the scraped values.
            if (fields != null) foreach (var f in fields) form[f.Key] = f.Value;
            var action = Regex.Match(Html, "<form[^>]*action=\"([^\"]*)\"", RegexOptions.IgnoreCase).Groups[1].Value;
            HttpContent content = new FormUrlEncodedContent(form);
            // A file needs multipart/form-data. Every scraped field is copied as a string part,
            // and the file is added as fileField with the name upload.txt and the UTF-8 bytes of
            // fileText.
            if (fileField != null)
            {
                var multipart = new MultipartFormDataContent();
                foreach (var f in form) multipart.Add(new StringContent(f.Value), f.Key);
                multipart.Add(new ByteArrayContent(System.Text.Encoding.UTF8.GetBytes(fileText)), fileField, "upload.txt");
                content = multipart;
            }
            return Send(new HttpRequestMessage(HttpMethod.Post, new Uri(Address, HttpUtility.HtmlDecode(action))) { Content = content });
        }

        string Send(HttpRequestMessage request)
        {
            var response = client.SendAsync(request).Result;
            // After redirects, RequestMessage is the last request sent, so Address holds the final
            // URL and its query.
            Address = response.RequestMessage.RequestUri;
            Html = response.Content.ReadAsStringAsync().Result;
            return Html;
        }

        static string Attr(string tag, string name)
        {
            // Requires whitespace before the name and double quotes around the value. For example,
            // Attr("<input type=\"text\" name=\"a&amp;b\">", "name") gives "a&b", while
            // "data-name" does not match "name".
            var m = Regex.Match(tag, "\\s" + name + "=\"([^\"]*)\"", RegexOptions.IgnoreCase);
            return m.Success ? HttpUtility.HtmlDecode(m.Groups[1].Value) : null;
        }
    }
}
