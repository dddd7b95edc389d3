Imports DataAccess.SQLHelper

Namespace RalveRen
Public Class CompanyUsageReport
    Inherits System.Web.UI.Page
    Protected WithEvents txtStart As System.Web.UI.WebControls.TextBox
    Protected WithEvents butStartCal As System.Web.UI.WebControls.ImageButton
    Protected WithEvents butEndCal As System.Web.UI.WebControls.ImageButton
    Protected WithEvents txtEnd As System.Web.UI.WebControls.TextBox
    Protected WithEvents butSubmit As System.Web.UI.WebControls.Button
    Protected WithEvents CompareValidator1 As System.Web.UI.WebControls.CompareValidator
    Protected WithEvents RequiredFieldValidator1 As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents CompareValidator2 As System.Web.UI.WebControls.CompareValidator
    Protected WithEvents RequiredFieldValidator2 As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents butPDF As System.Web.UI.WebControls.Button
    Protected WithEvents ReportViewer As C1.Web.C1WebReport.C1WebReport

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Writes a page path into session state under "CurrentPage"; nothing in this file reads it
        ' back.
        Session("CurrentPage") = "../main/welcome.aspx"

        ' Both dates default to today only on first load. On postback the dates the user typed are
        ' kept from view state.
        If Not Page.IsPostBack Then
            txtStart.Text = System.DateTime.Today
            txtEnd.Text = System.DateTime.Today
        End If

        ' The client-side handler opens the calendar popup with the target text box in its query
        ' string. Returning false stops the image button from posting back.
        butStartCal.Attributes.Add("onclick", "cal=window.open('../Utility/calendar.aspx?ctrl=Form1.txtStart','Calendar','width=180,height=150,left=200,top=170');cal.focus();return false;")
        butEndCal.Attributes.Add("onclick", "cal=window.open('../Utility/calendar.aspx?ctrl=Form1.txtEnd','Calendar','width=180,height=150,left=250,top=170');cal.focus();return false;")

        ' Runs on every request, after the defaults above are set, so the first load reports today
        ' only and each postback reruns with the current dates.
        ConfigureReport()
    End Sub

    ''' <summary>
    ''' Points the viewer at the "Company Usage" definition in reports.xml and supplies its SQL,
    ''' header values and connection string. Caching is off so every request reruns the query.
    ''' </summary>
    Private Sub ConfigureReport()
        With ReportViewer
            .ReportSource.FileName = "reports.xml"
            .ReportSource.ReportName = "Company Usage"
            .Cache.Enabled = False

            With .Report
                Dim strCompany, strConn, strRecSrc, strDelimiter As String

                strConn = CType(Application("strConn"), String)
                ' Date literals are wrapped in # when the connection string mentions Jet, and in
                ' single quotes otherwise. For example, the start bound becomes #MM/dd/yyyy
                ' 12:00:00 am# or 'MM/dd/yyyy 12:00:00 am'.
                If strConn.ToLower.IndexOf("jet") <> -1 Then
                    strDelimiter = "#"
                Else
                    strDelimiter = "'"
                End If

                ' CInt turns a missing session value into 0, which leaves the report with no rows.
                Dim intCompany As Integer = CInt(Session("OperatorCompany"))
                ' Groups usage by customer full name and sums the four counters. The bounds run
                ' from midnight of the start day to 11:59:59 pm of the end day, so both days count
                ' in full. If a date text does not parse, SqlDate returns an empty string and that
                ' bound keeps only its time part.
                strRecSrc = "Select " & vbTab & "C.FName + ' ' + C.LName as [Name], SUM(U.Minutes) as [Total Minutes], SUM(U.Minutes2) as [Total Minutes2], SUM(U.Download) as [Total Download], SUM(U.Upload) as [Total Upload] " & _
                                " From [Usage] as U WITH (NOLOCK) JOIN Customers as C WITH (NOLOCK) ON U.CustomerID = C.ID " & _
                                 " Where C.CompanyId =" & intCompany & " AND StopTime >= " & strDelimiter & SqlDate(txtStart.Text) & " 12:00:00 am" & strDelimiter & _
                                 " AND StopTime <= " & strDelimiter & SqlDate(txtEnd.Text) & " 11:59:59 pm" & strDelimiter & _
                    " Group By C.FName + ' ' + C.LName ORDER BY [Name]"


                ' Any failure in the company-name lookup transfers to the error page with the
                ' URL-encoded exception message.
                Try
                    strCompany = CType(ExecuteScalar(strConn, "SELECT Name FROM Companies WITH (NOLOCK) WHERE ID=" & intCompany), String)
                Catch ex As Exception
                    Server.Transfer("../Main/error.aspx?message=" & Server.UrlEncode(ex.Message))
                End Try
                ' The header shows the date texts exactly as typed, not the normalised values used
                ' in the query.
                .Sections("Header").Fields("lblCompanyName").Value = strCompany
                .Sections("Header").Fields("lblStart").Value = txtStart.Text
                .Sections("Header").Fields("lblEnd").Value = txtEnd.Text
                .DataSource.RecordSource = strRecSrc
                ' When the word "provider" is absent from the connection string, the SQL Server
                ' OLE DB provider is prefixed before the string is handed to the report data
                ' source.
                If strConn.IndexOf("provider") = -1 Then
                    strConn = "Provider=SQLOledb;" & strConn
                End If
                .DataSource.ConnectionString = strConn
            End With
        End With
    End Sub

    ''' <summary>
    ''' Parses with the current culture and writes the date back as invariant MM/dd/yyyy, so the SQL
    ''' text does not depend on the server's locale. Text that does not parse gives an empty string.
    ''' </summary>
    Private Function SqlDate(ByVal strValue As String) As String
        Dim dtValue As Date
        If Date.TryParse(strValue, dtValue) Then
            Return dtValue.ToString("MM/dd/yyyy", System.Globalization.CultureInfo.InvariantCulture)
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Page_Load has already rebuilt the report before this handler runs, so this only returns the
    ''' viewer to its first page.
    ''' </summary>
    Private Sub butSubmit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles butSubmit.Click
        ReportViewer.CurrentPage = 1
    End Sub

    Private Sub ButPDF_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles butPDF.Click
        ' Exports the report as configured during this request's Page_Load.
        ReportViewer.ShowPDF()
    End Sub

End Class
End Namespace
