Imports System.Text.RegularExpressions
Imports TestHarness
Imports Xunit

Public Class CalendarTests
    <Fact>
    Public Sub PickedDayIsWrittenIntoTheOpenersBoxAndTheWindowCloses()
        Dim browser = Site.Login("admin", "admin")
        browser.Get("Utility/calendar.aspx?ctrl=getElementById(%27ctl00_contents_txtStartDate%27)")
        ' Takes the postback argument of the link showing day 15; the Calendar control's argument
        ' counts days from 1 January 2000, which the test converts back below.
        Dim day = Regex.Match(browser.Html, "__doPostBack\('Calendar1','(\d+)'\)""[^>]*>15<").Groups(1).Value
        browser.Post("Calendar1", Nothing, day)
        ' For example, an argument of 31 gives 02/01/2000.
        Dim picked = New Date(2000, 1, 1).AddDays(CInt(day)).ToString("MM/dd/yyyy", Globalization.CultureInfo.InvariantCulture)
        Assert.Contains("window.opener.document.getElementById('ctl00_contents_txtStartDate').value =""" & picked & """;self.close();", browser.Html)
    End Sub
End Class
