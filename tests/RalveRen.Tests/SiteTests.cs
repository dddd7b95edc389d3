/*
 * Tests the login outcomes: an administrator reaches the home page with the full menu, wrong or
 * disabled credentials stay on the login page, and a plain operator gets the menu without
 * settings.
 */
using System;
using TestHarness;
using Xunit;

public class SiteTests
{
    [Fact]
    public void AdministratorReachesHomeWithCompanyMessageAndMenu()
    {
        var site = Site.Login("admin", "admin");
        Assert.EndsWith("/Default.aspx", site.Address.AbsolutePath);
        // The home page reports that no company has been defined yet.
        Assert.Contains("No Company has been defined.", site.Html);
        Assert.Contains(">Customers</a>", site.Html);
        Assert.Contains(">RADIUS Settings</a>", site.Html);
    }

    /// <summary>
    /// Covers a wrong password for an enabled operator, and the right password for a disabled one.
    /// </summary>
    [Theory]
    [InlineData("wrong", false)]
    [InlineData("secret", true)]
    public void WrongPasswordOrDisabledOperatorStaysOnLogin(string password, bool disabled)
    {
        var user = "op" + Guid.NewGuid().ToString("N").Substring(0, 8);
        // `disabled` fills the `Disable` column, so the second case fails only because of that
        // flag.
        Db.Scalar(Site.DbConnectionString, "INSERT INTO Operators (UserID, Password, Name, CompanyID, Administrator, Disable) VALUES (@p0, 'secret', 'Op', 0, 0, @p1)", user, disabled);
        var site = Site.Login(user, password);
        Assert.EndsWith("/login.aspx", site.Address.AbsolutePath);
        Assert.Contains("Invalid UserID and/or Password, or User Disabled.", site.Html);
    }

    [Fact]
    public void OperatorWhoIsNoAdministratorSeesNoSettingsMenu()
    {
        var user = "op" + Guid.NewGuid().ToString("N").Substring(0, 8);
        Db.Scalar(Site.DbConnectionString, "INSERT INTO Operators (UserID, Password, Name, CompanyID, Administrator, Disable) VALUES (@p0, 'secret', 'Op', 0, 0, 0)", user);
        var site = Site.Login(user, "secret");
        Assert.EndsWith("/Default.aspx", site.Address.AbsolutePath);
        Assert.Contains(">Customers</a>", site.Html);
        // A non-administrator gets neither the Settings link nor the link to the operators page.
        Assert.DoesNotContain(">Settings</a>", site.Html);
        Assert.DoesNotContain("Operators/default.aspx", site.Html);
    }
}
