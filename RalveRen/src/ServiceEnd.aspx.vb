Imports System.Data.SqlClient
Imports system.Data.OleDb
Imports C1.Win.C1Report
Imports C1.Web.C1WebReport
Imports DataAccess

Namespace RalveRen
Public Class ServiceEnd
    Inherits System.Web.UI.Page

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
    Protected WithEvents butSubmit As System.Web.UI.WebControls.Button
    Protected WithEvents ButPDF As System.Web.UI.WebControls.Button
    Protected WithEvents CompareValidator1 As System.Web.UI.WebControls.CompareValidator
    Protected WithEvents txtDays As System.Web.UI.WebControls.TextBox
    Protected WithEvents ReportViewer As C1.Web.C1WebReport.C1WebReport

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Session("CurrentPage") = "../main/welcome.aspx"
        If Page.IsPostBack = False Then
            Try
                Dim strConn As String = CType(Application("strConn"), String)
                ' The default day count is read from Settings only on the first load, so a value
                ' the user types survives postbacks.
                txtDays.Text = CType(SQLHelper.ExecuteScalar(strConn, "SELECT Notif_Days_Befor FROM Settings"), String)

            Catch ex As Exception
                Server.Transfer("../Main/error.aspx?message=" & Server.UrlEncode(ex.Message))
            End Try
        End If

        ' The report is configured on every request, so the PDF and page changes use the current
        ' day count.
        ConfigureReport()

    End Sub
    Private Sub ConfigureReport()
        ' configure the report, point it to reports.xml
        ReportViewer.ReportSource.FileName = "reports.xml"
        ' select the End of Service report
        ReportViewer.ReportSource.ReportName = "End of Service"
        ' turn off caching of reports (for testing only)
        ReportViewer.Cache.Enabled = False
        '' populate the report's data source and
        '' set the field binding for the report db field to the asp:textbox
        With ReportViewer.Report

            Dim companyID As Integer = CType(Session("OperatorCompany"), Integer)
            Dim company As String
            Dim strConn As String = CType(Application("strConn"), String)

            Dim days As Integer
            Try
                ' Text that is not a number gives 0 days, which makes the date window empty and
                ' the report lists no rows.
                days = CInt(txtDays.Text)
            Catch
                days = 0
            End Try

            ' EndDate must be after now and before now plus the day count. For example, 30 lists
            ' active customers whose service ends within the next 30 days.
            Dim strSQL As String = "select FName, LName, Phone, Email " & _
              " from Customers AS C WITH (NOLOCK) LEFT JOIN Services AS S WITH (NOLOCK)" & _
              " ON S.ID = C.ServiceID " & _
              " Where C.CompanyId =" & companyID & " AND C.Disable=0 AND C.Deleted=0 " & _
              " AND C.EndDate>getdate() AND C.EndDate< dateadd(d," & days & ",getdate()) ORDER BY LName, FName"

            Try
                company = CType(SQLHelper.ExecuteScalar(strConn, "SELECT Name FROM Companies WITH (NOLOCK) WHERE ID=" & Session("OperatorCompany")), String)


            Catch ex As Exception
                Server.Transfer("../Main/error.aspx?message=" & Server.UrlEncode(ex.Message))
            End Try


            .Sections("Header").Fields("lblCompany").Value = company

            ' The header shows the text as typed, while the query uses the parsed number.
            .Sections("Header").Fields("lblDays").Value = txtDays.Text


            .DataSource.RecordSource = strSQL


            ' The report reads its data through OLE DB, so a Provider is added when the connection
            ' string lacks one.
            If strConn.IndexOf("provider") = -1 Then
                strConn = "Provider=SQLOledb;" & strConn
            End If
            .DataSource.ConnectionString = strConn

        End With
    End Sub

    Private Sub butSubmit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles butSubmit.Click
        ' A new day count can change the number of pages, so viewing restarts at page 1.
        ReportViewer.CurrentPage = 1
    End Sub

    Private Sub ButPDF_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButPDF.Click
        ReportViewer.ShowPDF()
    End Sub
End Class
End Namespace
