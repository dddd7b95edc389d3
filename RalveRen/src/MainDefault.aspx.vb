Imports DataAccess

Namespace RalveRen
Public Class MainDefault
    Inherits System.Web.UI.Page

    Protected PageAddress As String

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
        'Put user code to initialize the page here
        Session("OperatorID") = User.Identity.Name

        If Session("OperatorCompany") Is Nothing Then
            'Get administrator status
            Dim ds As DataSet = Nothing
            Try
                ds = SQLHelper.ExecuteDataset(Application("strConn"), "SELECT * FROM Operators WHERE UserID='" & CStr(Session("OperatorID")).Replace("'", "''") & "'")
                If ds.Tables(0).Rows.Count <> 0 Then
                    Dim drCurrentRow As DataRow = ds.Tables(0).Rows(0)
                    Session("OperatorAdmin") = drCurrentRow("Administrator")
                    Session("OperatorCompany") = drCurrentRow("CompanyID")
                End If
            Catch ex As Exception
                Server.Transfer("../Main/error.aspx?message=" & Server.UrlEncode(ex.Message))
            Finally
                If Not ds Is Nothing Then
                    ds.Dispose()
                End If
            End Try
        End If

        PageAddress = Request.QueryString("page")
        If PageAddress = "" AndAlso (Not Session("CurrentPage") Is Nothing) Then
            PageAddress = CStr(Session("CurrentPage"))
        End If
        If PageAddress = "" Then
            PageAddress = "welcome.aspx"
        End If

        lblVersion.Text = CStr(Application("Version"))

        Menu1.UserRoles.Clear()
        If (Session("OperatorAdmin")) Then
            Menu1.UserRoles.Add("Admin")
        End If
        Menu1.DataSource = Server.MapPath("../main/menu.xml")
        Menu1.DataBind()
    End Sub

End Class
End Namespace
