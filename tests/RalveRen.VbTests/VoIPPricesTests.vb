Imports TestHarness
Imports Xunit

Public Class VoIPPricesTests
    <Fact>
    Public Sub ListShowsTheServicesPricesByCodeLeadsToTheCSharpPagesAndDeletesThemAll()
        Dim cs = Site.DbConnectionString
        ' The same insert serves every price row; SCOPE_IDENTITY returns the new row's ID, which
        ' is kept only for the "33" row.
        Dim sql = "INSERT INTO VoIPPrices (ServiceID, CountryCode, Price) VALUES (@p0, @p1, 0.25); SELECT SCOPE_IDENTITY()"
        Dim s = CInt(Db.Scalar(cs, "INSERT INTO Services (Name) VALUES (@p0); SELECT SCOPE_IDENTITY()", Guid.NewGuid().ToString()))
        Db.Scalar(cs, sql, s, "49")
        Dim first = CInt(Db.Scalar(cs, sql, s, "33"))
        ' This row belongs to another ServiceID, so it must stay off the page and survive Delete
        ' All, which the count of 1 later checks.
        Db.Scalar(cs, sql, s + 1000000, "44")
        Dim browser = Site.Login("admin", "admin")
        browser.Get("Services/VoIPPrices.aspx?ServiceID=" & s)
        ' The pattern needs 33 before 49, although 49 was inserted first, so the list is ordered
        ' by country code.
        Assert.Matches("33</td><td>0.25</td>[\s\S]*49</td><td>0.25</td>", browser.Html)
        Assert.Contains("UploadVoIP.aspx?ServiceID=" & s & "&#39;", browser.Html)
        ' The first grid row is the "33" row, so its postback should redirect to EditVoIP with
        ' that row's ID.
        browser.Post("DataGrid1$ctl01$ctl00")
        Assert.Equal("/Services/EditVoIP.aspx?ID=" & first & "&ServiceID=" & s, browser.Address.PathAndQuery)
        browser.Get("VoIPPrices.aspx?ServiceID=" & s)
        browser.Post("btnDeleteAll")
        Assert.DoesNotContain("0.25</td>", browser.Html)
        Assert.Equal(1, CInt(Db.Scalar(cs, "SELECT COUNT(*) FROM VoIPPrices WHERE ServiceID IN (@p0, @p1)", s, s + 1000000)))
        browser.Post("butAdd")
        Assert.Equal("/Services/EditVoIP.aspx?ServiceID=" & s, browser.Address.PathAndQuery)
    End Sub
End Class
