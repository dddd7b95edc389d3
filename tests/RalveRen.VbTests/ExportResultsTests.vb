''' <summary>
''' Adds three customers sharing a fresh last name, two in company 0 and one in company 999, each
''' with one login. It then posts the export search by that name as admin and loads the page named
''' in the returned window.open script, which must list both company-0 logins and no company-999
''' one.
''' </summary>
Public Class ExportResultsTests
    <Xunit.Fact>
    Public Sub ExportOpensTheMatchedCustomersOfTheCompanyWithTheirLogins()
        Dim cs = TestHarness.Site.DbConnectionString
        Dim tag = Guid.NewGuid().ToString("N").Substring(0, 8)
        For Each company In New Integer() {0, 0, 999}
            Dim id = TestHarness.Db.Scalar(cs, "INSERT INTO Customers (FName, LName, CompanyID, StartDate, EndDate) VALUES ('X', @p0, @p1, getdate(), getdate()); SELECT SCOPE_IDENTITY()", "x" & tag, company)
            ' LoginIDs encode tag, company and customer ID, so cells can be counted per company.
            TestHarness.Db.Scalar(cs, "INSERT INTO Logins (CustomerID, LoginID, Password) VALUES (@p0, @p1, 'pw')", id, "e" & tag & "c" & company & "i" & id)
        Next
        Dim site = TestHarness.Site.Login("admin", "admin")
        site.Get("/Customers/Export.aspx")
        site.Post("ctl00$contents$btnSubmit", New Dictionary(Of String, String) From {{"ctl00$contents$txtLastName", "x" & tag}})
        Dim html = site.Get(Text.RegularExpressions.Regex.Match(site.Html, "window.open\('([^']*)'").Groups(1).Value)
        Xunit.Assert.Equal(2, Text.RegularExpressions.Regex.Matches(html, "<td>e" & tag & "c0i").Count)
        Xunit.Assert.DoesNotContain("c999i", html)
    End Sub
End Class
