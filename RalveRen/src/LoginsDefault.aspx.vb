Imports DataAccess

Namespace RalveRen
Public Class LoginsDefault
    Inherits System.Web.UI.Page
    Public CustomerID As String
    Public dsLogins As New DataSet

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()

    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        CustomerID = Request.QueryString("CustomerID")
        If CustomerID = "" Then Exit Sub

        dsLogins = SQLHelper.ExecuteDataset(Application("strConn"), "SELECT ID,LoginID FROM Logins WHERE CustomerID=" & CInt(CustomerID) & " ORDER BY LoginID")
        dlstLogins.DataBind()
    End Sub

    Private Sub butAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles butAdd.Click
        Response.Redirect("edit.aspx?CustomerID=" & CustomerID)
    End Sub


End Class
End Namespace
