Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports DataAccess

Namespace RalveRen
Public Class ExportResults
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


    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load


        ' Put user code to initialize the page here
        Dim firstname As String
        Dim firstnameLikePart As String
        Dim lastname As String
        Dim lastnameLikePart As String

        firstname = Replace(Request("fn"), "'", "''")
        firstnameLikePart = Request("fnp")

        lastname = Replace(Request("ln"), "'", "''")
        lastnameLikePart = Request("lnp")


        Dim strSQL As String = " Select FName AS [First Name], LName AS [Last Name],  StartDate, EndDate, Balance, L.LoginID AS [Login ID], L.Password AS [Password] From Customers AS C JOIN Logins AS L ON L.CustomerID = C.ID " & _
                                  "WHERE CompanyID = " & CStr(Session("OperatorCompany")) & " AND FName LIKE "
        If firstnameLikePart = "0" Then
            strSQL = strSQL & "'" & firstname & "%'"
        End If
        If firstnameLikePart = "1" Then
            strSQL = strSQL & "'%" & firstname & "'"
        End If
        If firstnameLikePart = "2" Then
            strSQL = strSQL & "'%" & firstname & "%'"
        End If
        strSQL = strSQL & " AND LName Like "
        If lastnameLikePart = "0" Then
            strSQL = strSQL & "'" & lastname & "%'"
        End If
        If lastnameLikePart = "1" Then
            strSQL = strSQL & "'%" & lastname & "'"
        End If
        If lastnameLikePart = "2" Then
            strSQL = strSQL & "'%" & lastname & "%'"
        End If

        strSQL = strSQL + " Order By FName, LName, L.LoginID"

        ''''''''''''''''''''''''''''''
        'export to excel
        '''''''''''''''''''''''''
        Dim dg As New DataGrid()
        dg.HeaderStyle.Font.Bold = True
        dg.HeaderStyle.BackColor = System.Drawing.Color.Silver
        dg.DataSource = SQLHelper.ExecuteDataset(Application("strConn"), strSQL)
        dg.DataBind()

        Response.ContentType = "application/vnd.ms-excel"
        Response.Charset = ""
        EnableViewState = False

        Dim stringWriter As New System.IO.StringWriter()
        Dim htmlWriter As New HtmlTextWriter(stringWriter)
        '                             Obtain HTML
        dg.RenderControl(htmlWriter)


        Response.Write(stringWriter.ToString())
        Response.End()
    End Sub

End Class
End Namespace
