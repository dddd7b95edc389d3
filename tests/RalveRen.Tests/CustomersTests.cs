/*
 * Tests the customer pages end to end. Rows go straight into the site's database, the pages are
 * driven through one logged-in Site, and results are checked in the returned HTML and by querying
 * the tables again. The static fields are set in textual order: the connection string, a random
 * eight-character tag, a new company, and then an operator of that company who logs in. Every test
 * in the class therefore shares that company and that one session. Tagged names and login IDs keep
 * each run's rows apart from other rows in the database.
 */
using System;
using System.Collections.Generic;
using TestHarness;
using Xunit;

public class CustomersTests
{
    /// <summary>
    /// Read from the site's web.config so the tests write to the same database that the pages read.
    /// </summary>
    static readonly string Cs = Site.DbConnectionString;
    /// <summary>
    /// Format "N" gives 32 hex digits without hyphens, and the first eight are kept.
    /// </summary>
    static readonly string Tag = Guid.NewGuid().ToString("N").Substring(0, 8);
    /// <summary>
    /// SCOPE_IDENTITY comes back as a decimal, hence Convert.ToInt32.
    /// </summary>
    static readonly int Company = Convert.ToInt32(Db.Scalar(Cs, "INSERT INTO Companies (Name) VALUES (@p0); SELECT SCOPE_IDENTITY()", "co" + Tag));
    /// <summary>
    /// Must follow Company, because static initializers run in textual order and LoginOperator
    /// inserts the operator with Company.
    /// </summary>
    static readonly Site Operator = LoginOperator();

    static Site LoginOperator()
    {
        // The literal password 'pw' stored here is the one posted at login.
        Db.Scalar(Cs, "INSERT INTO Operators (UserID, Password, Name, CompanyID) VALUES (@p0, 'pw', 'Op', @p1)", "op" + Tag, Company);
        return Site.Login("op" + Tag, "pw");
    }

    static int AddCustomer(string first, string last, int deleted = 0)
    {
        // Sets StartDate and EndDate to the current server time; deleted is 0 or 1.
        return Convert.ToInt32(Db.Scalar(Cs, "INSERT INTO Customers (FName, LName, CompanyID, Deleted, StartDate, EndDate) VALUES (@p0, @p1, @p2, @p3, getdate(), getdate()); SELECT SCOPE_IDENTITY()",
            first, last, Company, deleted));
    }

    static Dictionary<string, string> Fields(params string[] pairs)
    {
        var d = new Dictionary<string, string>();
        // Pairs are name, value. For example, Fields("txtLastName", "Lx") gives {
        // "ctl00$contents$txtLastName": "Lx" }; an odd count throws when the last name has no
        // value.
        for (int i = 0; i < pairs.Length; i += 2) d["ctl00$contents$" + pairs[i]] = pairs[i + 1];
        return d;
    }

    [Fact]
    public void ListShowsCompanyCustomersNotDeletedFilteredByNameAndLogin()
    {
        int a = AddCustomer("Ann", "L" + Tag), b = AddCustomer("Bob", "L" + Tag);
        int gone = AddCustomer("Gone", "L" + Tag, 1);
        Db.Scalar(Cs, "INSERT INTO Logins (CustomerID, LoginID) VALUES (@p0, @p1)", b, "lg" + Tag);
        // The GET loads the search form that the Post below fills and sends back.
        Operator.Get("/Customers/default.aspx");
        var html = Operator.Post("ctl00$contents$btnSearch", Fields("txtLastName", "L" + Tag));
        Assert.Contains("edit.aspx?ID=" + a, html);
        Assert.Contains("edit.aspx?ID=" + b, html);
        // The trailing quote stops ID 12 from matching inside the link for ID 123.
        Assert.DoesNotContain("edit.aspx?ID=" + gone + "\"", html);
        // Adds the login filter; only b has a Logins row with that ID.
        html = Operator.Post("ctl00$contents$btnSearch", Fields("txtLastName", "L" + Tag, "txtLogin", "lg" + Tag));
        Assert.DoesNotContain("edit.aspx?ID=" + a + "\"", html);
        Assert.Contains("edit.aspx?ID=" + b, html);
    }

    [Fact]
    public void EditSavesNewCustomerIntoOperatorCompanyAndDeletesIt()
    {
        Operator.Get("/Customers/edit.aspx");
        Operator.Post("ctl00$contents$btnSave", Fields("txtFirstName", "New", "txtLastName", "E" + Tag, "txtEndDate", "12/31/2030"));
        // The save lands on edit.aspx with the new customer's ID in the query; "?ID=42" splits
        // into "?ID" and "42".
        int id = Convert.ToInt32(Operator.Address.Query.Split('=')[1]);
        Assert.Equal(Company, Convert.ToInt32(Db.Scalar(Cs, "SELECT CompanyID FROM Customers WHERE ID = @p0 AND LName = @p1", id, "E" + Tag)));
        Operator.Post("ctl00$contents$btnDelete");
        // Deletion sets the flag instead of removing the row, and the bit column reads back as
        // bool true.
        Assert.Equal(true, Db.Scalar(Cs, "SELECT Deleted FROM Customers WHERE ID = @p0", id));
    }

    [Fact]
    public void EditSavesACustomerWhoseDatesAreNull()
    {
        // StartDate and EndDate are left out so both are null.
        int id = Convert.ToInt32(Db.Scalar(Cs, "INSERT INTO Customers (FName, LName, CompanyID) VALUES ('Ann', @p0, @p1); SELECT SCOPE_IDENTITY()", "N" + Tag, Company));
        Operator.Get("/Customers/edit.aspx?ID=" + id);
        // Only the first name changes; the empty date boxes are posted back as scraped.
        Operator.Post("ctl00$contents$btnSave", Fields("txtFirstName", "Anna"));
        Assert.Equal("?ID=" + id, Operator.Address.Query);
        // COUNT(*) comes back as an int, so it compares equal to the int 1.
        Assert.Equal(1, Db.Scalar(Cs, "SELECT COUNT(*) FROM Customers WHERE ID = @p0 AND FName = 'Anna' AND StartDate IS NULL AND EndDate IS NULL", id));
    }

    [Fact]
    public void LoginPopupAddsALoginAndRefusesAnExistingLoginID()
    {
        int c = AddCustomer("Log", "P" + Tag);
        // The same login ID is posted twice: the first pass adds it, and the second must be
        // refused.
        for (int i = 0; i < 2; i++)
        {
            Operator.Get("/Customers/editLoginID.aspx?CustomerID=" + c);
            Operator.Post("DetailsView1$ctl03", new Dictionary<string, string> { { "DetailsView1$ctl01", "p" + Tag }, { "DetailsView1$ctl02", "pw" } });
        }
        Assert.Contains("exists already", Operator.Html);
        // Still one row after two submissions.
        Assert.Equal(1, Db.Scalar(Cs, "SELECT COUNT(*) FROM Logins WHERE LoginID = @p0 AND CustomerID = @p1", "p" + Tag, c));
    }

    [Fact]
    public void ServicePopupAssignsServiceWhichTheCustomerAndPaymentsPagesShow()
    {
        string service = "S" + Tag;
        // Converted to a string so it can be posted as the dropdown value.
        var sid = Db.Scalar(Cs, "INSERT INTO Services (CompanyID, Name, SignupFee, MonthlyFee, Duration) VALUES (@p0, @p1, 10, 20, 30); SELECT SCOPE_IDENTITY()", Company, service).ToString();
        int c = AddCustomer("Svc", "S" + Tag);
        Operator.Get("/Customers/Service.aspx?CustomerID=" + c);
        // Changing the service is posted as a postback of drpServices, with the new value set in
        // the fields.
        Operator.Post("drpServices", new Dictionary<string, string> { { "drpServices", sid } });
        Operator.Post("butOK", new Dictionary<string, string> { { "txtUsage", "5" } });
        // The decimal literals matter: Assert.Equal compares the boxed values, and an int 5 would
        // not equal a decimal 5.
        Assert.Equal(5m, Db.Scalar(Cs, "SELECT Balance FROM Customers WHERE ID = @p0 AND ServiceID = @p1", c, sid));
        Assert.Equal(35m, Db.Scalar(Cs, "SELECT Total FROM Payments WHERE CustomerID = @p0", c));
        Assert.Contains(service, Operator.Get("/Customers/edit.aspx?ID=" + c));
        Assert.Contains(service, Operator.Get("/Customers/Payments.aspx?CustomerID=" + c));
    }

    [Fact]
    public void AutoGenCreatesCustomersWithLoginsAndReportsAnExistingLoginID()
    {
        // Takes g+tag+"2" in advance with a login of customer 0. It is the second ID that start 1,
        // count 2 and the serial at the end produce, after g+tag+"1".
        Db.Scalar(Cs, "INSERT INTO Logins (CustomerID, LoginID) VALUES (0, @p0)", "g" + Tag + "2");
        Db.Scalar(Cs, "INSERT INTO Services (CompanyID, Name) VALUES (@p0, 'G')", Company);
        Operator.Get("/Customers/AutoGen.aspx");
        Operator.Post("ctl00$contents$btnSubmit", Fields("txtStart", "1", "txtCount", "2", "optSerialPos", "End", "txtFirstName", "Gen",
            "txtLastName", "G" + Tag, "txtEndDate", "12/31/2030", "txtLogin1", "g" + Tag));
        // Confirms the generation on the second step.
        var html = Operator.Post("ctl00$contents$btnContinue");
        Assert.Contains("Existing LoginID cannot be re-created: g" + Tag + "2", html);
        // Both customers are created even though one of their login IDs already existed.
        Assert.Equal(2, Db.Scalar(Cs, "SELECT COUNT(*) FROM Customers WHERE CompanyID = @p0 AND LName LIKE @p1", Company, "G" + Tag + "%"));
        // The count of 2 is the pre-inserted login plus one new login, so the existing ID was not
        // created again.
        Assert.Equal(2, Db.Scalar(Cs, "SELECT COUNT(*) FROM Logins WHERE LoginID LIKE @p0", "g" + Tag + "%"));
    }

    [Fact]
    public void AutoGenWithAnEmptyEndDateGivesTheDateSqlServerTakesForIt()
    {
        Db.Scalar(Cs, "INSERT INTO Services (CompanyID, Name) VALUES (@p0, 'G')", Company);
        Operator.Get("/Customers/AutoGen.aspx");
        // No end date is posted, so the scraped, empty end-date box is sent.
        Operator.Post("ctl00$contents$btnSubmit", Fields("txtStart", "1", "txtCount", "1", "txtFirstName", "N" + Tag, "txtLastName", "N", "txtLogin1", "n" + Tag));
        Operator.Post("ctl00$contents$btnContinue");
        Operator.Get("/Customers/default.aspx");
        var html = Operator.Post("ctl00$contents$btnSearch", Fields("txtFirstName", "N" + Tag));
        // SQL Server converts an empty string to the datetime 1900-01-01, shown here as
        // 01/01/1900.
        Assert.Contains("01/01/1900", html);
        // Takes the first edit link in the results, which is the generated customer.
        var id = System.Text.RegularExpressions.Regex.Match(html, @"edit\.aspx\?ID=(\d+)").Groups[1].Value;
        Assert.Contains("value=\"01/01/1900\"", Operator.Get("/Customers/edit.aspx?ID=" + id));
        Assert.Contains("01/01/1900", Operator.Get("/Customers/Service.aspx?CustomerID=" + id));
    }

    [Fact]
    public void AutoDelDeletesMatchedCustomersWithTheirRows()
    {
        int a = AddCustomer("D" + Tag + "x", "One"), b = AddCustomer("D" + Tag + "y", "Two"), keep = AddCustomer("K" + Tag, "Three");
        // Batch parameters: @p0 gets a login, a usage row and a custom attribute, and @p2 (b) gets
        // a payment, so both customers have linked rows.
        Db.Scalar(Cs, "INSERT INTO Logins (CustomerID, LoginID) VALUES (@p0, @p1); INSERT INTO Usage (CustomerID) VALUES (@p0); INSERT INTO CustomAttribs (CustomerID) VALUES (@p0); INSERT INTO Payments (CustomerID, ServiceID) VALUES (@p2, 0)", a, "d" + Tag, b);
        Operator.Get("/Customers/AutoDel.aspx");
        Operator.Post("ctl00$contents$btnSubmit", Fields("txtFirstName", "D" + Tag));
        // Five counts are summed, so the single zero shows that both customers and every linked
        // row are gone.
        Assert.Equal(0, Db.Scalar(Cs, "SELECT (SELECT COUNT(*) FROM Customers WHERE ID IN (@p0, @p1)) + (SELECT COUNT(*) FROM Logins WHERE CustomerID = @p0) + (SELECT COUNT(*) FROM Usage WHERE CustomerID = @p0) + (SELECT COUNT(*) FROM CustomAttribs WHERE CustomerID = @p0) + (SELECT COUNT(*) FROM Payments WHERE CustomerID = @p1)", a, b));
        // The K-prefixed first name does not match the D+tag filter, so this customer stays.
        Assert.Equal(1, Db.Scalar(Cs, "SELECT COUNT(*) FROM Customers WHERE ID = @p0", keep));
    }

    [Fact]
    public void AutoDelAndExportRefuseEmptyNames()
    {
        foreach (var page in new[] { "/Customers/AutoDel.aspx", "/Customers/Export.aspx" })
        {
            Operator.Get(page);
            // A first name of only "%" gets the same refusal as an empty name on both pages.
            Assert.Contains("Must specify at least one of the First Name or Last Name.", Operator.Post("ctl00$contents$btnSubmit", Fields("txtFirstName", "%")));
        }
    }
}
