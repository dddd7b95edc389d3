/*
 * End-to-end tests for the administration pages: companies and their IP pools, clients, operators,
 * access control, the server commands page and the error log. Each test logs in through `Site`,
 * seeds or checks rows with `Sql`, and asserts on page HTML or row values. Names get a random
 * suffix from `Unique` so repeated runs don't collide.
 */
using System;
using System.Collections.Generic;
using TestHarness;
using Xunit;

public class SettingsTests
{
    /// <summary>
    /// The name prefix for fields of the DetailsView on master-page forms.
    /// </summary>
    const string Dv = "ctl00$contents$DetailsView1$";

    static object Sql(string sql, params object[] values)
    {
        return Db.Scalar(Site.DbConnectionString, sql, values);
    }

    /// <summary>
    /// Appends eight hex characters of a new GUID to the prefix.
    /// </summary>
    static string Unique(string prefix)
    {
        return prefix + Guid.NewGuid().ToString("N").Substring(0, 8);
    }

    static int NewCompany(string name)
    {
        return Convert.ToInt32(Sql("INSERT INTO Companies (Name) VALUES (@p0); SELECT SCOPE_IDENTITY()", name));
    }

    [Fact]
    public void CompanyIsAddedAndGetsAnIPPoolAddress()
    {
        var site = Site.Login("admin", "admin");
        string name = Unique("Co7 & ");
        site.Get("Companies/edit.aspx");
        site.Post(Dv + "ctl02", new Dictionary<string, string> { { Dv + "ctl01", name } });
        Assert.Contains(name.Replace("&", "&amp;"), site.Html);
        var id = Sql("SELECT ID FROM Companies WHERE Name = @p0", name);
        site.Get("editIPPool.aspx?CompanyID=" + id);
        // Field names on the IP pool page carry no master-page prefix.
        site.Post("DetailsView1$ctl02", new Dictionary<string, string> { { "DetailsView1$ctl01", "10.7.0.1" } });
        // A successful save answers with the script call that closes the popup and reloads its
        // opener.
        Assert.Contains("CloseAndReloadOpener(true)", site.Html);
        site.Get("edit.aspx?ID=" + id);
        Assert.Contains(">10.7.0.1</a>", site.Html);
    }

    [Fact]
    public void CompanyIsDeletedOnlyWithoutCustomers()
    {
        var site = Site.Login("admin", "admin");
        int id = NewCompany(Unique("Co7"));
        var customer = Sql("INSERT INTO Customers (FName, CompanyID) VALUES ('x', @p0); SELECT SCOPE_IDENTITY()", id);
        site.Get("Companies/edit.aspx?ID=" + id);
        // With a customer attached, Delete is rendered as a disabled link that carries the reason
        // as its title.
        Assert.Contains("<a title=\"Cannot delete Company. There are Customers or Services assigned to this Company.\" class=\"aspNetDisabled\">Delete</a>", site.Html);
        Sql("DELETE FROM Customers WHERE ID = @p0", customer);
        site.Get("edit.aspx?ID=" + id);
        // Once the customer is removed, the `Delete$0` postback deletes the company.
        site.Post("ctl00$contents$DetailsView1", null, "Delete$0");
        Assert.Equal(0, Sql("SELECT COUNT(*) FROM Companies WHERE ID = @p0", id));
    }

    [Fact]
    public void ClientIsAddedWithWhatLoadClientsReads()
    {
        var site = Site.Login("admin", "admin");
        string name = Unique("Nas7");
        site.Get("Clients/Edit.aspx");
        // The fields posted are name, IP, secret and incoming port, in that order.
        site.Post(Dv + "ctl05", new Dictionary<string, string> { { Dv + "ctl01", name }, { Dv + "ctl02", "10.7.1.1" }, { Dv + "ctl03", "s3cret" }, { Dv + "ctl04", "3799" } });
        Assert.Contains(name + " (10.7.1.1)", site.Html);
        Assert.Equal(3799, Sql("SELECT IncomingPort FROM Clients WHERE Name = @p0 AND IP = '10.7.1.1' AND Secret = 's3cret'", name));
    }

    [Fact]
    public void OperatorOfACompanyIsAddedAndSeesTheCompanyName()
    {
        var site = Site.Login("admin", "admin");
        string company = Unique("Co7"), user = Unique("op7");
        int id = NewCompany(company);
        site.Get("Operators/Edit.aspx");
        site.Post(Dv + "ctl06", new Dictionary<string, string> { { Dv + "ctl01", user }, { Dv + "ctl02", "pw" }, { Dv + "ctl03", "Op" }, { Dv + "drpCompany", id.ToString() } });
        // A new operator is expected to be stored as neither administrator nor disabled.
        Assert.Equal(id, Sql("SELECT CompanyID FROM Operators WHERE UserID = @p0 AND Administrator = 0 AND Disable = 0", user));
        // The new operator's own login shows the company name in the master page label.
        Assert.Contains("id=\"ctl00_lblCompany\">" + company + "<", Site.Login(user, "pw").Html);
    }

    [Fact]
    public void NonAdministratorIsSentToAccessDenied()
    {
        string user = Unique("op7");
        // The row sets no `Administrator` value, so the test expects the operator not to be an
        // administrator.
        Sql("INSERT INTO Operators (UserID, Password, Name) VALUES (@p0, 'pw', 'Op')", user);
        var site = Site.Login(user, "pw");
        site.Get("/Operators/default.aspx");
        Assert.Equal("/AccessDenied.aspx", site.Address.AbsolutePath);
    }

    [Fact]
    public void CommandsPageShowsTheServiceControllersErrorWithTheServerStopped()
    {
        var site = Site.Login("admin", "admin");
        site.Get("Server/commands.aspx");
        // The page is expected to show an error label, with Start enabled and Stop disabled.
        Assert.Contains("id=\"ctl00_contents_lblError\" style=\"color:Red;\">Error: ", site.Html);
        Assert.Contains("value=\"Start\" id=", site.Html);
        Assert.Contains("value=\"Stop\" disabled=\"disabled\"", site.Html);
    }

    [Fact]
    public void CommandsPageKeepsEachOperatorsServer()
    {
        // Two separate admin sessions each set a different server name. After `b` sets `hostb`,
        // `a` still shows `hosta`, so the choice is kept per session.
        Site a = Site.Login("admin", "admin"), b = Site.Login("admin", "admin");
        foreach (var s in new[] { a, b })
        {
            s.Get("Server/commands.aspx");
            s.Post("ctl00$contents$butChangeServer", new Dictionary<string, string> { { "ctl00$contents$txtServerName", s == a ? "hosta" : "hostb" } });
        }
        a.Post("ctl00$contents$butRefresh");
        Assert.Contains("value=\"hosta\" name=\"ctl00$contents$txtServerName\"", a.Html);
    }

    [Fact]
    public void ErrorLogShowsTheNewestRows()
    {
        // The `<` checks that log messages are HTML-encoded.
        string message = Unique("err7 <");
        Sql("INSERT INTO ErrorLog (ErrorID, Message) VALUES (7, @p0); INSERT INTO ErrorLog (ErrorID, Message) VALUES (7, @p1)", message + "a", message + "b");
        var site = Site.Login("admin", "admin");
        site.Get("Server/viewlog.aspx");
        // Asking for one row shows only `b`, the later insert.
        site.Post("ctl00$contents$butRefresh", new Dictionary<string, string> { { "ctl00$contents$txtNumRows", "1" } });
        Assert.Contains(message.Replace("<", "&lt;") + "b", site.Html);
        Assert.DoesNotContain(message.Replace("<", "&lt;") + "a", site.Html);
    }
}
