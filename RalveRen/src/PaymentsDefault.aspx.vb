Imports DataAccess.SQLHelper

Namespace RalveRen
Public Class PaymentsDefault
    Inherits System.Web.UI.Page

    Private CustomerID As String

    Public dsPayments As New DataSet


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

    Protected WithEvents grdPayments As System.Web.UI.WebControls.DataGrid

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        CustomerID = Request.QueryString("CustomerID")
        If CustomerID = "" Then
            Return
        End If
        Dim intCustomerID As Integer
        If Not Integer.TryParse(CustomerID, intCustomerID) Then
            Return
        End If
        If Not Page.IsPostBack Then
            Dim strConn As String = CType(Application("strConn"), String)
            dsPayments = ExecuteDataset(strConn, "SELECT P.*,S.Name,P.PayMethod  AS Method FROM " & _
                    "Payments as P,Services as S  WHERE CustomerID=" & CustomerID & " AND S.ID=P.ServiceID")
            grdPayments.DataBind()
        End If
    End Sub

End Class
End Namespace
