Imports DataAccess.SQLHelper

Namespace RalveRen
''' <summary>
''' Shows the raw usage rows of one customer, chosen by the CustomerID query string, between two
''' dates, with a PDF export.
''' </summary>
Public Class UsageReport
    Inherits System.Web.UI.Page
    Protected WithEvents butSubmit As System.Web.UI.WebControls.Button
    Protected WithEvents butStartCal As System.Web.UI.WebControls.ImageButton
    Protected WithEvents txtStart As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtEnd As System.Web.UI.WebControls.TextBox
    Protected WithEvents butEndCal As System.Web.UI.WebControls.ImageButton
    ''' <summary>
    ''' Holds the raw query-string text. ConfigureReport puts this text, not a parsed number, into
    ''' both SQL statements.
    ''' </summary>
    Public CustomerID As String
    Protected WithEvents CompareValidator1 As System.Web.UI.WebControls.CompareValidator
    Protected WithEvents RequiredFieldValidator1 As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents CompareValidator2 As System.Web.UI.WebControls.CompareValidator
    Protected WithEvents RequiredFieldValidator2 As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents ReportViewer As C1.Web.C1WebReport.C1WebReport
    Protected WithEvents ButPDF As System.Web.UI.WebControls.Button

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

        ' A missing, empty or non-integer CustomerID returns before the date defaults, the
        ' calendar wiring and ConfigureReport, so the viewer is left unconfigured.
        CustomerID = Request.QueryString("CustomerID")
        If CustomerID = "" Then
            Return
        End If
        Dim intCustomerID As Integer
        ' The parse only gates the request. The parsed value is not used afterwards.
        If Not Integer.TryParse(CustomerID, intCustomerID) Then
            Return
        End If

        ' Today's date is the default only on first load. Postbacks keep the user's dates.
        If Not Page.IsPostBack Then
            Me.txtStart.Text = System.DateTime.Today
            Me.txtEnd.Text = System.DateTime.Today
        End If

        ' Opens the calendar popup for the target text box and returns false so the button does
        ' not post back.
        butStartCal.Attributes.Add("onclick", "cal=window.open('../Utility/calendar.aspx?ctrl=Form1.txtStart','calendar','width=180,height=150,left=200,top=170');cal.focus();return false;")
        butEndCal.Attributes.Add("onclick", "cal=window.open('../Utility/calendar.aspx?ctrl=Form1.txtEnd','calendar','width=180,height=150,left=250,top=170');cal.focus();return false;")

        ' Reached on every valid request, so each postback rebuilds the report from the current
        ' text boxes.
        ConfigureReport()
    End Sub

    ''' <summary>
    ''' Chooses the report definition, builds the row query and the header values, and sets the
    ''' connection string. Caching is disabled so each request requeries.
    ''' </summary>
    Private Sub ConfigureReport()
        With ReportViewer
            .ReportSource.FileName = "reports.xml"
            ' CBool turns a missing application value into False, which selects the plain "Usage
            ' Report" definition.
            If CBool(Application("EnableVoIP")) Then
                .ReportSource.ReportName = "VoIP Usage Report"
            Else
                .ReportSource.ReportName = "Usage Report"
            End If
            .Cache.Enabled = False
            With .Report
                Dim strCompany, strName, strConn, strRecSrc, strDelimiter As String
                strConn = CType(Application("strConn"), String)
                ' Date literals are wrapped in # when the connection string mentions Jet, and in
                ' single quotes otherwise.
                If strConn.ToLower.IndexOf("jet") <> -1 Then
                    strDelimiter = "#"
                Else
                    strDelimiter = "'"
                End If
                ' Returns every usage column for the customer. The join keeps only rows whose
                ' customer exists in Customers. The bounds run from midnight of the start day to
                ' 11:59:59 pm of the end day, and an unparseable date leaves only the time part.
                ' Rows are in U.ID order.
                strRecSrc = "SELECT U.*  FROM [Usage] as U WITH (NOLOCK) " & _
                    "JOIN Customers as C WITH (NOLOCK) ON U.CustomerID = C.ID  WHERE U.CustomerID=" & CustomerID & _
                    " AND StopTime >= " & strDelimiter & SqlDate(txtStart.Text) & " 12:00:00 am" & strDelimiter & _
                    " AND StopTime <= " & strDelimiter & SqlDate(txtEnd.Text) & " 11:59:59 pm" & strDelimiter & _
                    " ORDER BY U.ID"
                ' The company lookup uses the operator's session company, not the customer's
                ' company. A failure in either lookup transfers to the error page.
                Try
                    strCompany = CType(ExecuteScalar(strConn, "SELECT Name FROM Companies WITH (NOLOCK) WHERE ID=" & Session("OperatorCompany")), String)
                    strName = CType(ExecuteScalar(strConn, "SELECT FName+' '+LName FROM Customers WITH (NOLOCK) WHERE ID=" & CustomerID), String)
                Catch ex As Exception
                    Server.Transfer("../Main/error.aspx?message=" & Server.UrlEncode(ex.Message))
                End Try
                .Sections("Header").Fields("lblCompany").Value = strCompany
                .Sections("Header").Fields("lblName").Value = strName
                ' The header shows the date texts as typed rather than as normalised for the
                ' query.
                .Sections("Header").Fields("lblStart").Value = txtStart.Text
                .Sections("Header").Fields("lblEnd").Value = txtEnd.Text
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
    ''' Converts a current-culture date text to invariant MM/dd/yyyy. Unparseable text gives an
    ''' empty string.
    ''' </summary>
    Private Function SqlDate(ByVal strValue As String) As String
        Dim dtValue As Date
        If Date.TryParse(strValue, dtValue) Then
            Return dtValue.ToString("MM/dd/yyyy", System.Globalization.CultureInfo.InvariantCulture)
        End If
        Return ""
    End Function

    Private Sub butSubmit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles butSubmit.Click
        ' The report was rebuilt in Page_Load before this handler runs, so this only returns the
        ' viewer to page one.
        ReportViewer.CurrentPage = 1
    End Sub


    Private Sub ButPDF_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButPDF.Click
        ' Exports the report configured in this request's Page_Load as a PDF.
        ReportViewer.ShowPDF()
    End Sub


End Class
End Namespace
