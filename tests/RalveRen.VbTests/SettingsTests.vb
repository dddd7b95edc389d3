''' <summary>
''' Drives the server settings form as admin. The first test saves an SMTP server name containing an
''' apostrophe, checks it in the database and HTML-encoded in the reloaded form, then expects Reload
''' to lead to the Server Commands page. The second expects enabling notifications without a start
''' time to raise an alert and leave no row with notifications on.
''' </summary>
Public Class SettingsTests
    Shared ReadOnly Cs As String = TestHarness.Site.DbConnectionString

    <Xunit.Fact>
    Public Sub SavedSettingIsReadBackAndReloadGoesToTheCommandsPage()
        Dim old = TestHarness.Db.Scalar(Cs, "SELECT SMTP_Server FROM Settings")
        Try
            Dim site = TestHarness.Site.Login("admin", "admin")
            site.Get("/Server/settings.aspx")
            site.Post("ctl00$contents$butApply", New Dictionary(Of String, String) From {{"ctl00$contents$txtSMTP", "mail.o'test"}})
            Xunit.Assert.Contains("lblSaved", site.Html)
            Xunit.Assert.Equal("mail.o'test", TestHarness.Db.Scalar(Cs, "SELECT SMTP_Server FROM Settings"))
            site.Get("settings.aspx")
            Xunit.Assert.Contains("value=""mail.o&#39;test""", site.Html)
            site.Post("ctl00$contents$butReload")
            Xunit.Assert.Contains("<h2>Server Commands</h2>", site.Html)
        Finally
            ' Restores the saved SMTP value even when an assertion fails.
            TestHarness.Db.Scalar(Cs, "UPDATE Settings SET SMTP_Server = @p0", old)
        End Try
    End Sub

    <Xunit.Fact>
    Public Sub NotificationsWithoutAStartTimeAreNotSaved()
        Dim site = TestHarness.Site.Login("admin", "admin")
        site.Get("/Server/settings.aspx")
        site.Post("ctl00$contents$butApply", New Dictionary(Of String, String) From {{"ctl00$contents$chkEnableNotif", "on"}, {"ctl00$contents$txtNotifStartTime", ""}})
        Xunit.Assert.Contains("alert(""Please enter Notification start time."")", site.Html)
        ' Assumes notifications are off in every Settings row before the post.
        Xunit.Assert.Equal(0, TestHarness.Db.Scalar(Cs, "SELECT COUNT(*) FROM Settings WHERE Enable_Notifications <> 0"))
    End Sub
End Class
