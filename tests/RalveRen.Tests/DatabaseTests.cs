using RalveRen;
using TestHarness;
using Xunit;

public class DatabaseTests
{
    public DatabaseTests()
    {
        Assert.NotNull(Db.ConnectionString);
    }

    [Fact]
    public void GetUserFindsTheSeededAdministratorAndNoUnknownUser()
    {
        var admin = Operator.GetUser("admin");
        Assert.Equal("admin", admin.Password);
        Assert.Equal("Administrator", admin.Name);
        Assert.Equal(0, admin.CompanyID);
        Assert.True(admin.IsAdmin);
        Assert.False(admin.IsDisabled);
        Assert.Null(Operator.GetUser("nobody"));
    }
}
