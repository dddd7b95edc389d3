Imports TestHarness
Imports Xunit

Public Class SurchargesTests
    <Fact>
    Public Sub ListShowsTheServicesSurchargesAndLeadsToEditSurcharge()
        Dim cs = Site.DbConnectionString
        Dim sql = "INSERT INTO Surcharges (ServiceID, Surcharge, SurchargeType, EvaluateAttribName, EvaluateType, EvaluateValue, OrderId) VALUES (@p0, @p1, @p2, 'A', @p3, 'V', @p4); SELECT SCOPE_IDENTITY()"
        Dim s = CInt(Db.Scalar(cs, "INSERT INTO Services (Name) VALUES (@p0); SELECT SCOPE_IDENTITY()", Guid.NewGuid().ToString()))
        ' The first inserted surcharge has OrderId 2 and the second OrderId 1, and the list
        ' assertion expects the second one first.
        Db.Scalar(cs, sql, s, 0.5D, 1, 20, 2)
        Dim first = CInt(Db.Scalar(cs, sql, s, 0.25D, 0, 21, 1))
        Dim browser = Site.Login("admin", "admin")
        browser.Get("Services/Surcharges.aspx?ServiceID=" & s)
        ' Per the expected text, SurchargeType 0 shows as Per Minute, 1 as Per Connection,
        ' EvaluateType 21 as StartsWith and 20 as Contains.
        Assert.Matches("0.25</td><td>Per Minute</td><td>A StartsWith V</td>[\s\S]*0.5</td><td>Per Connection</td><td>A Contains V</td>", browser.Html)
        ' Posts the command button of the first listed row, which must lead to editing the
        ' surcharge with OrderId 1.
        browser.Post("myDataGrid$ctl01$ctl00")
        Assert.Equal("/Services/EditSurcharge.aspx?ID=" & first & "&ServiceID=" & s, browser.Address.PathAndQuery)
        browser.Get("Surcharges.aspx?ServiceID=" & s)
        browser.Post("butAdd")
        Assert.Equal("/Services/EditSurcharge.aspx?ServiceID=" & s, browser.Address.PathAndQuery)
    End Sub
End Class
