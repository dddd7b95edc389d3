Imports DataAccess.SQLHelper

Namespace RalveRen
''' <summary>
''' Lists active customers of the operator's company whose balance is below a threshold the user can
''' edit, with a PDF export.
''' </summary>
Public Class LowBalance
    Inherits System.Web.UI.Page
    Protected WithEvents CompareValidator1 As System.Web.UI.WebControls.CompareValidator
    Protected WithEvents butSubmit As System.Web.UI.WebControls.Button
    Protected WithEvents txtBalance As System.Web.UI.WebControls.TextBox
    Protected WithEvents ButPDF As System.Web.UI.WebControls.Button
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
        Session("CurrentPage") = "../main/welcome.aspx"

        ' The threshold is loaded from Settings only on first load. Later postbacks keep whatever
        ' the user entered.
        If Not Page.IsPostBack Then
            Try
                Dim strConn As String = CType(Application("strConn"), String)
                ' The scalar goes through CSng and then CStr, so it is displayed as a Single in
                ' the current culture. A value that will not convert throws and is sent to the
                ' error page.
                Me.txtBalance.Text = CStr(CSng(ExecuteScalar(strConn, "SELECT Notif_Credit_Lessthan FROM Settings")))
            Catch ex As Exception
                Server.Transfer("../Main/error.aspx?message=" & Server.UrlEncode(ex.Message))
            End Try
        End If
        ' Runs on every request so the report always reflects the threshold currently in the text
        ' box.
        ConfigureReport()
    End Sub


    Private Sub ConfigureReport()
        With ReportViewer
            .ReportSource.FileName = "reports.xml"
            .ReportSource.ReportName = "Low Balance"
            .Cache.Enabled = False
            With .Report
                Dim strCompany, strConn, strRecSrc As String
                Dim intCompany As Integer
                ' Implicit conversion from the session object. A missing value becomes 0.
                intCompany = Session("OperatorCompany")
                strConn = CType(Application("strConn"), String)
                ' The BillingModel=1 test in WHERE removes customers with no matching service row,
                ' so the LEFT JOIN behaves like an inner join. Only enabled, undeleted customers
                ' with an EndDate still in the future are listed. If the threshold does not parse,
                ' SqlNumber yields NULL, the comparison is never true and the report is empty.
                strRecSrc = "select C.FName, C.LName, C.Phone, C.Email, C.Balance  from Customers AS C WITH (NOLOCK) LEFT JOIN Services AS S WITH (NOLOCK) ON S.ID = C.ServiceID " + _
                                " Where C.CompanyId =" & intCompany & " AND C.Disable=0 AND C.Deleted=0 AND S.BillingModel=1 AND C.EndDate>getdate()" + _
                                   " AND C.Balance<" & SqlNumber(txtBalance.Text) & " ORDER BY LName, FName"
                Try
                    strCompany = CType(ExecuteScalar(strConn, "SELECT Name FROM Companies WITH (NOLOCK) WHERE ID=" & Session("OperatorCompany")), String)
                Catch ex As Exception
                    Server.Transfer("../Main/error.aspx?message=" & Server.UrlEncode(ex.Message))
                End Try
                .Sections("Header").Fields("lblCompany").Value = strCompany
                ' The header echoes the threshold text as typed, while the query uses the
                ' normalised number.
                .Sections("Header").Fields("lblBalance").Value = Me.txtBalance.Text
                .DataSource.RecordSource = strRecSrc
                ' When the word "provider" is absent from the connection string, the SQL Server
                ' OLE DB provider is prefixed for the report data source.
                If strConn.IndexOf("provider") = -1 Then
                    strConn = "Provider=SQLOledb;" & strConn
                End If
                .DataSource.ConnectionString = strConn
            End With
        End With
    End Sub

    ''' <summary>
    ''' Parses with the current culture and writes with the invariant culture, so the decimal
    ''' separator in the SQL is always a period. For example, "12,5" under a comma-decimal culture
    ''' becomes "12.5". Unparseable text returns the literal NULL.
    ''' </summary>
    Private Function SqlNumber(ByVal strValue As String) As String
        Dim dblValue As Double
        If Double.TryParse(strValue, dblValue) Then
            Return dblValue.ToString(System.Globalization.CultureInfo.InvariantCulture)
        End If
        Return "NULL"
    End Function

    Private Sub butSubmit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles butSubmit.Click
        ' Page_Load has already reconfigured the report, so the click only resets paging.
        ReportViewer.CurrentPage = 1
    End Sub

    Private Sub ButPDF_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButPDF.Click
        ' Exports the report configured in this request's Page_Load as a PDF.
        ReportViewer.ShowPDF()
    End Sub

End Class
End Namespace
