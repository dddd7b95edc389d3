/*
 * End-to-end tests for the Services pages, driven through a logged-in browser session (`Site`) and
 * checked directly against the database through `Db.Scalar`. Each test seeds its rows with SQL,
 * works the pages by GET and form posts, then asserts on the returned HTML, the final address or
 * row counts. Every name a test creates ends in the per-instance suffix `u`, so assertions and
 * `LIKE` filters only see that test's rows, even when the database is shared. The page control
 * names follow the prefixes in `C` and `D`.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;
using TestHarness;
using Xunit;

public class ServicesTests
{
    const string C = "ctl00$contents$", D = "DetailsView1$";
    static readonly string Cs = Site.DbConnectionString;
    /// <summary>
    /// Eight hex characters of a new GUID. xUnit builds a new class instance for each test, so each
    /// test gets its own suffix.
    /// </summary>
    readonly string u = Guid.NewGuid().ToString("N").Substring(0, 8);
    /// <summary>
    /// An administrator session opened for each test instance; tests that need an operator or a
    /// fresh session log in separately.
    /// </summary>
    readonly Site site = Site.Login("admin", "admin");

    /// <summary>
    /// Appends `SELECT SCOPE_IDENTITY()` to the insert, so the scalar returned is the identity of
    /// the row just inserted, converted to int.
    /// </summary>
    static int Id(string insert, params object[] v) => Convert.ToInt32(Db.Scalar(Cs, insert + "; SELECT SCOPE_IDENTITY()", v));
    static int Count(string from, params object[] v) => Convert.ToInt32(Db.Scalar(Cs, "SELECT COUNT(*) FROM " + from, v));
    /// <summary>
    /// Inserts a service named `name` plus the suffix, under company 0 unless another is given, and
    /// returns its ID.
    /// </summary>
    int NewService(string name = "S", int company = 0) => Id("INSERT INTO Services (CompanyID, Name) VALUES (@p0, @p1)", company, name + u);
    /// <summary>
    /// Pairs alternate strings into form fields: `F("a","1","b","2")` gives `{a:1, b:2}`. An odd
    /// trailing string is dropped by the integer division, and a repeated key makes `ToDictionary`
    /// throw.
    /// </summary>
    static Dictionary<string, string> F(params string[] kv) => Enumerable.Range(0, kv.Length / 2).ToDictionary(i => kv[2 * i], i => kv[2 * i + 1]);
    /// <summary>
    /// Collects the text of table cells that consist of word characters ending in this test's
    /// suffix. For example, a cell holding `p1` plus the suffix yields that whole string.
    /// </summary>
    string[] Names() => Regex.Matches(site.Html, "<td>(\\w*" + u + ")</td>").Cast<Match>().Select(m => m.Groups[1].Value).ToArray();

    [Fact]
    public void ListShowsTheOperatorsCompanyServicesOnly()
    {
        int company = Id("INSERT INTO Companies (Name) VALUES (@p0)", u);
        Db.Scalar(Cs, "INSERT INTO Operators (UserID, Password, CompanyID) VALUES (@p0, 'pw', @p1)", u, company);
        int a = NewService("A", company), b = NewService("B", company);
        // A service under company 0, which the operator of the new company must not see.
        NewService("X");
        var op = Site.Login(u, "pw");
        op.Get("Services/default.aspx");
        Assert.Contains("href=\"edit.aspx?ID=" + a + "\">A" + u, op.Html);
        Assert.Contains("href=\"edit.aspx?ID=" + b + "\">B" + u, op.Html);
        Assert.DoesNotContain("X" + u, op.Html);
    }

    [Fact]
    public void AnotherCompanysServiceIsNotOpened()
    {
        int company = Id("INSERT INTO Companies (Name) VALUES (@p0)", u);
        Db.Scalar(Cs, "INSERT INTO Operators (UserID, Password, CompanyID) VALUES (@p0, 'pw', @p1)", u, company);
        int other = NewService("X");
        var op = Site.Login(u, "pw");
        op.Get("Services/edit.aspx?ID=" + other);
        // Opening another company's service by ID redirects to the access-denied page rather than
        // rendering it.
        Assert.Equal("/AccessDenied.aspx", op.Address.AbsolutePath);
        Assert.DoesNotContain("X" + u, op.Html);
    }

    [Fact]
    public void SaveInsertsThenUpdatesAndTheFormShowsTheRow()
    {
        site.Get("Services/edit.aspx");
        // The first save inserts a row with these fields. `Debit` is expected to be stored as
        // `BillingModel = 1`, and the checked box as `EnableSurcharges = 1`.
        site.Post(C + "btnSave", F(C + "txtName", "N" + u, C + "drpDurationType", "H", C + "radBillingMode", "Debit",
            C + "drpEAPType", "13", C + "txtMinuteFee2", "0.0125", C + "chkSurcharges", "on"));
        site.Post(C + "btnSave", F(C + "txtName", "M" + u));
        Assert.Equal(0, Count("Services WHERE Name = @p0", "N" + u));
        int id = Convert.ToInt32(Db.Scalar(Cs, "SELECT ID FROM Services WHERE Name = @p0 AND DurationType = 'H' AND BillingModel = 1 AND EAPType = 13 AND MinuteFee2 = 0.0125 AND EnableSurcharges = 1 AND CompanyID = 0", "M" + u));
        // The relative path relies on the session's current page being under `Services/`.
        site.Get("edit.aspx?ID=" + id);
        Assert.Contains("value=\"Debit\" checked", site.Html);
        // The stored numbers must be turned back into the checked radio and the selected list
        // entry.
        Assert.Contains("selected=\"selected\" value=\"13\"", site.Html);
    }

    [Fact]
    public void DeleteRemovesTheService()
    {
        int s = NewService();
        site.Get("Services/edit.aspx?ID=" + s);
        site.Post(C + "btnDelete");
        Assert.Equal("/Services/default.aspx", site.Address.AbsolutePath);
        Assert.Equal(0, Count("Services WHERE ID = @p0", s));
    }

    [Fact]
    public void DeleteIsRefusedWhileCustomersUseTheService()
    {
        int s = NewService();
        Id("INSERT INTO Customers (ServiceID) VALUES (@p0)", s);
        site.Get("Services/edit.aspx?ID=" + s);
        // While a customer refers to the service, its Delete button is rendered disabled and the
        // row stays.
        Assert.Contains("disabled", Regex.Match(site.Html, "<input[^>]*btnDelete[^>]*>").Value);
        Assert.Equal(1, Count("Services WHERE ID = @p0", s));
    }

    [Fact]
    public void AttributesAreKeptApartByOwnerAndPeriod()
    {
        int s = NewService();
        // `DBNull.Value` formats as an empty string, so the names become `p`, `p1` and `p2`, each
        // plus the suffix.
        foreach (var p in new object[] { DBNull.Value, 1, 2 })
            Db.Scalar(Cs, "INSERT INTO CustomAttribs (ServiceID, PeriodID, AttribName) VALUES (@p0, @p1, @p2)", s, p, "p" + p + u);
        // The service's ID is reused as a customer ID, so only the owner column tells this row
        // from the service rows.
        Db.Scalar(Cs, "INSERT INTO CustomAttribs (CustomerID, AttribName) VALUES (@p0, @p1)", s, "c" + u);
        site.Get("Services/Attribs.aspx?ServiceID=" + s + "&PeriodID=1");
        Assert.Equal(new[] { "p1" + u }, Names());
        site.Get("Attribs.aspx?CustomerID=" + s);
        Assert.Equal(new[] { "c" + u }, Names());
        site.Get("Attribs.aspx?ServiceID=" + s);
        // Without `PeriodID`, only the service row whose period is null is listed.
        Assert.Equal(new[] { "p" + u }, Names());
        site.Post("lnkDeleteAll");
        Assert.Empty(Names());
        // All four rows match the suffix; three remain, so delete-all removed only the row that
        // was listed.
        Assert.Equal(3, Count("CustomAttribs WHERE AttribName LIKE @p0", "%" + u));
    }

    [Fact]
    public void EditAttribAddsEditsAndDeletesWithTheConditionTypeAsNumber()
    {
        int s = NewService();
        site.Get("Services/editAttrib.aspx?ServiceID=" + s + "&PeriodID=2");
        site.Post(D + "ctl06", F(D + "ctl01", "Filter-Id", D + "ctl02", u, D + "drpEvaluateType", "21"));
        int id = Convert.ToInt32(Db.Scalar(Cs, "SELECT ID FROM CustomAttribs WHERE ServiceID = @p0 AND CustomerID = 0 AND PeriodID = 2 AND EvaluateType = 21 AND AttribValue = @p1", s, u));
        site.Get("editAttrib.aspx?ID=" + id + "&ServiceID=" + s + "&PeriodID=2");
        // A postback to `DetailsView1` with argument `Edit$0` switches the view to edit mode
        // before the update.
        site.Post("DetailsView1", null, "Edit$0");
        site.Post(D + "ctl06", F(D + "drpEvaluateType", "22"));
        // The value is unchanged although only the evaluate type was posted.
        Assert.Equal(1, Count("CustomAttribs WHERE ID = @p0 AND EvaluateType = 22 AND AttribValue = @p1", id, u));
        site.Post("DetailsView1", null, "Delete$0");
        Assert.Equal(0, Count("CustomAttribs WHERE ID = @p0", id));
    }

    [Fact]
    public void EditSurchargeAddsEditsAndDeletes()
    {
        int s = NewService();
        site.Get("Services/EditSurcharge.aspx?ServiceID=" + s);
        site.Post(D + "ctl05", F(D + "ctl01", "0.5", D + "drpSurchargeType", "1", D + "drpEvaluateType", "20"));
        // A new surcharge is expected to get `OrderId` 0.
        int id = Convert.ToInt32(Db.Scalar(Cs, "SELECT ID FROM Surcharges WHERE ServiceID = @p0 AND Surcharge = 0.5 AND SurchargeType = 1 AND EvaluateType = 20 AND OrderId = 0", s));
        site.Get("EditSurcharge.aspx?ID=" + id + "&ServiceID=" + s);
        site.Post("DetailsView1", null, "Edit$0");
        site.Post(D + "ctl05", F(D + "ctl01", "0.75", D + "drpSurchargeType", "0"));
        Assert.Equal(1, Count("Surcharges WHERE ID = @p0 AND Surcharge = 0.75 AND SurchargeType = 0 AND EvaluateType = 20", id));
        site.Post("DetailsView1", null, "Delete$0");
        Assert.Equal(0, Count("Surcharges WHERE ID = @p0", id));
    }

    [Fact]
    public void EditVoIPAddsEditsAndDeletes()
    {
        int s = NewService();
        site.Get("Services/EditVoIP.aspx?ServiceID=" + s);
        site.Post(D + "ctl03", F(D + "ctl01", "44", D + "ctl02", "0.1"));
        int id = Convert.ToInt32(Db.Scalar(Cs, "SELECT ID FROM VoIPPrices WHERE ServiceID = @p0 AND CountryCode = '44' AND Price = 0.1", s));
        site.Get("EditVoIP.aspx?ID=" + id + "&ServiceID=" + s);
        site.Post("DetailsView1", null, "Edit$0");
        site.Post(D + "ctl03", F(D + "ctl02", "0.2"));
        Assert.Equal(1, Count("VoIPPrices WHERE ID = @p0 AND Price = 0.2", id));
        site.Post("DetailsView1", null, "Delete$0");
        Assert.Equal(0, Count("VoIPPrices WHERE ID = @p0", id));
    }

    /// <summary>
    /// Creates a service holding one price for country 33 and uploads `text` as the file from a
    /// fresh admin session. It asserts the response contains `expected` and returns the service ID
    /// for the caller's counts.
    /// </summary>
    int Upload(string text, string expected)
    {
        int s = NewService();
        Db.Scalar(Cs, "INSERT INTO VoIPPrices (ServiceID, CountryCode, Price) VALUES (@p0, '33', 0.5)", s);
        var site = Site.Login("admin", "admin");
        site.Get("Services/UploadVoIP.aspx?ServiceID=" + s);
        Assert.Contains(expected, site.Post("btnUpload", null, null, "FileUpload1", text));
        return s;
    }

    [Fact]
    public void UploadReplacesThePrices()
    {
        // The space after the comma in `49, 0.2` is accepted.
        int s = Upload("44,0.1\n49, 0.2\n", "49</td><td>0.2</td>");
        Assert.Equal(2, Count("VoIPPrices WHERE ServiceID = @p0 AND (CountryCode = '44' AND Price = 0.1 OR CountryCode = '49' AND Price = 0.2)", s));
        // The earlier price for 33 is gone, so a successful upload replaces the service's prices
        // instead of adding to them.
        Assert.Equal(0, Count("VoIPPrices WHERE ServiceID = @p0 AND CountryCode = '33'", s));
    }

    [Fact]
    public void UploadRefusesABadLineByItsNumberAndAnEmptyFile()
    {
        // Each refused upload leaves only the original 33 row. The valid first line is not stored
        // either, and a repeated country code is refused like a bad separator.
        Assert.Equal(1, Count("VoIPPrices WHERE ServiceID = @p0", Upload("44,0.1\n49;0.2\n", "Invalid file format in line 2")));
        Assert.Equal(1, Count("VoIPPrices WHERE ServiceID = @p0", Upload("", "Upload file was not provided or file is empty")));
        Assert.Equal(1, Count("VoIPPrices WHERE ServiceID = @p0", Upload("44,0.1\n44,0.2\n", "Invalid file format in line 2")));
    }
}
