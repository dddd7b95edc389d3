/*
 * Tests the report pages against rows each test inserts. xUnit creates a new instance for every
 * test, so the constructor makes a fresh tag, company, operator and logged-in Site each time.
 * Helpers insert customers and read back identity values. Each test posts a report form with dates
 * or limits set around the rows' values and checks which tagged names appear in the returned HTML.
 */
using System;
using System.Collections.Generic;
using TestHarness;
using Xunit;

// Each test logs in as an operator of a company of its own; rows of company -1 belong to no operator.
public class ReportsTests
{
    static readonly string Cs = Site.DbConnectionString;
    /// <summary>
    /// An instance field, so every test gets a new tag.
    /// </summary>
    readonly string tag = Guid.NewGuid().ToString("N").Substring(0, 8);
    readonly int company;
    readonly Site site;

    public ReportsTests()
    {
        // Id appends SELECT SCOPE_IDENTITY to the insert.
        company = Id("INSERT INTO Companies (Name) VALUES (@p0)", "Co" + tag);
        Db.Scalar(Cs, "INSERT INTO Operators (UserID, Password, CompanyID) VALUES (@p0, 'pw', @p1)", "op" + tag, company);
        site = Site.Login("op" + tag, "pw");
    }

    static int Id(string sql, params object[] values)
    {
        // For example, "INSERT INTO Companies (Name) VALUES (@p0)" runs as "...; SELECT
        // SCOPE_IDENTITY()", and the decimal identity is converted to int.
        return Convert.ToInt32(Db.Scalar(Cs, sql + "; SELECT SCOPE_IDENTITY()", values));
    }

    /// <summary>
    /// Defaults: balance 0, an end 30 days from now, service 0, not disabled and not deleted. The
    /// first name gets the tag and the last name is always 'L'.
    /// </summary>
    int Customer(string name, int companyID, decimal balance = 0, int endDays = 30, int serviceID = 0, int disable = 0, int deleted = 0)
    {
        // EndDate is counted from the current time, so endDays -1 means ended a day ago.
        return Id("INSERT INTO Customers (FName, LName, CompanyID, Balance, EndDate, ServiceID, Disable, Deleted) VALUES (@p0, 'L', @p1, @p2, @p3, @p4, @p5, @p6)",
            name + tag, companyID, balance, DateTime.Now.AddDays(endDays), serviceID, disable, deleted);
    }

    Dictionary<string, string> Fields(params string[] nameValues)
    {
        var d = new Dictionary<string, string>();
        for (int i = 0; i < nameValues.Length; i += 2) d["ctl00$contents$" + nameValues[i]] = nameValues[i + 1];
        return d;
    }

    [Fact]
    public void OnlineUsersListsTheCompanysLoginsRefreshesAndRemovesOne()
    {
        Db.Scalar(Cs, "INSERT INTO Connected (LoginID, CustomerID) VALUES (@p0, @p1)", "in" + tag, Customer("Ann", company));
        // The customer of company -1 is connected too, and must not be listed.
        Db.Scalar(Cs, "INSERT INTO Connected (LoginID, CustomerID) VALUES (@p0, @p1)", "out" + tag, Customer("Bob", -1));
        site.Get("Reports/OnlineUsers.aspx");
        Assert.Contains("in" + tag, site.Html);
        Assert.Contains("Ann" + tag, site.Html);
        Assert.DoesNotContain("out" + tag, site.Html);
        // The login count is 1, from the company's own connection only.
        Assert.Contains("lblNumLogins\">1<", site.Html);

        site.Post("ctl00$contents$chkAutorefresh", Fields("chkAutorefresh", "on", "txtSeconds", "5"));
        // Five seconds shows up in the page script as 5000 ms.
        Assert.Contains(",5000);", site.Html);

        site.Post("ctl00$contents$btnRemove", Fields("txtLoginID", "in" + tag));
        // The trailing "<" checks that the ID no longer appears as cell text.
        Assert.DoesNotContain("in" + tag + "<", site.Html);
        Assert.Equal(0, Db.Scalar(Cs, "SELECT COUNT(*) FROM Connected WHERE LoginID = @p0", "in" + tag));
    }

    [Fact]
    public void PacketLogListsThePacketsOfTheCompanysLoginsBetweenTheDates()
    {
        Db.Scalar(Cs, "INSERT INTO Logins (CustomerID, LoginID) VALUES (@p0, @p1)", Customer("Ann", company), "in" + tag);
        Db.Scalar(Cs, "INSERT INTO Logins (CustomerID, LoginID) VALUES (@p0, @p1)", Customer("Bob", -1), "out" + tag);
        // Each entry is "attributes user date". One minute before the start day and midnight after
        // the end day bracket the range 03/10 to 03/11, which should include both whole days.
        foreach (var p in new[] { "first in 2020-03-09T23:59", "day1 in 2020-03-10T00:00", "day2 in 2020-03-11T23:59", "next in 2020-03-12T00:00", "other out 2020-03-10T12:00" })
        {
            var f = p.Split(' ');
            Db.Scalar(Cs, "INSERT INTO PacketLog ([Date], UserName, Attributes) VALUES (@p0, @p1, @p2)", DateTime.Parse(f[2]), f[1] + tag, f[0] + tag);
        }
        site.Get("Reports/PacketLog.aspx");
        site.Post("ctl00$contents$butRun", Fields("txtStartDate", "03/10/2020", "txtEndDate", "03/11/2020"));
        Assert.Contains("day1" + tag, site.Html);
        Assert.Contains("day2" + tag, site.Html);
        Assert.DoesNotContain("first" + tag, site.Html);
        Assert.DoesNotContain("next" + tag, site.Html);
        // Inside the dates, but the user belongs to the company -1 customer.
        Assert.DoesNotContain("other" + tag, site.Html);
    }

    [Fact]
    public void LowBalanceListsActiveDebitCustomersUnderTheAmount()
    {
        int debit = Id("INSERT INTO Services (CompanyID, Name, BillingModel) VALUES (@p0, 'debit', 1)", company);
        int credit = Id("INSERT INTO Services (CompanyID, Name, BillingModel) VALUES (@p0, 'credit', 0)", company);
        Customer("Low", company, 4.99m, 30, debit);
        // A balance of exactly 5 is not listed, so "under" is strict: 4.99 shows and 5 does not.
        Customer("Enough", company, 5, 30, debit);
        Customer("Credit", company, 1, 30, credit);
        // Each of these misses exactly one condition: a credit service, ended a day ago, disabled,
        // or another company.
        Customer("Ended", company, 1, -1, debit);
        Customer("Disabled", company, 1, 30, debit, 1);
        Customer("Other", -1, 1, 30, debit);
        site.Get("Reports/LowBalance.aspx");
        site.Post("ctl00$contents$butSubmit", Fields("txtBalance", "5"));
        Assert.Contains("Low" + tag, site.Html);
        foreach (var name in new[] { "Enough", "Credit", "Ended", "Disabled", "Other" }) Assert.DoesNotContain(name + tag, site.Html);
    }

    [Fact]
    public void ServiceEndListsActiveCustomersWhoseServiceEndsWithinTheDays()
    {
        Customer("Soon", company, 0, 9);
        // 9 days lies within the 10 and 11 lies beyond it; the ended customer is already past, and
        // the deleted one is otherwise within range.
        Customer("Later", company, 0, 11);
        Customer("Ended", company, 0, -1);
        Customer("Deleted", company, 0, 9, 0, 0, 1);
        site.Get("Reports/ServiceEnd.aspx");
        site.Post("ctl00$contents$butSubmit", Fields("txtDays", "10"));
        Assert.Contains("Soon" + tag, site.Html);
        foreach (var name in new[] { "Later", "Ended", "Deleted" }) Assert.DoesNotContain(name + tag, site.Html);
    }

    [Fact]
    public void CompanyUsageSumsEachCustomersUsageBetweenTheDates()
    {
        int ann = Customer("Ann", company), bob = Customer("Bob", -1);
        // Ann has 10 minutes at the start of 03/10, 5 at 23:59 on 03/11, and 100 at midnight on
        // 03/12, which is outside the range; Bob belongs to company -1.
        foreach (var u in new[] { new object[] { ann, "2020-03-10 00:00:00", 10 }, new object[] { ann, "2020-03-11 23:59:00", 5 },
            new object[] { ann, "2020-03-12 00:00:00", 100 }, new object[] { bob, "2020-03-10 12:00:00", 7 } })
            Db.Scalar(Cs, "INSERT INTO Usage (CustomerID, StopTime, Minutes, Minutes2, Download, Upload) VALUES (@p0, @p1, @p2, 1, @p2 * 100, @p2 * 10)", u[0], DateTime.Parse((string)u[1]), u[2]);
        site.Get("Reports/CompanyUsage.aspx");
        site.Post("ctl00$contents$butRun", Fields("txtStartDate", "03/10/2020", "txtEndDate", "03/11/2020"));
        // The expected row is minutes 10+5=15, Minutes2 1+1=2, download 1000+500=1500 and upload
        // 100+50=150; the 100-minute row is excluded.
        Assert.Contains("Ann" + tag + "</td><td>L</td><td>15</td><td>2</td><td>1500</td><td>150</td>", site.Html);
        Assert.DoesNotContain("Bob" + tag, site.Html);
    }
}
