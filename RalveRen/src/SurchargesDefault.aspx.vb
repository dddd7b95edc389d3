Imports DataAccess

Namespace RalveRen
''' <summary>
''' Lists one service's surcharges in a read-only grid. Add and Edit go to EditSurcharge.aspx, with
''' the ServiceID passed along so that page can come back here.
''' </summary>
Public Class SurchargesDefault
    Inherits System.Web.UI.Page
    Protected WithEvents butAdd As System.Web.UI.WebControls.Button
    Public ServiceID As String
    Protected myDataset As New DataSet
    Protected myDataView As New DataView
    Protected WithEvents myDataGrid As System.Web.UI.WebControls.DataGrid

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#Region "Web Form Designer Generated Code"
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private designerPlaceholderDeclaration As System.Object

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ServiceID = Request.QueryString("ServiceID")

        ' Adds one "WHEN value THEN 'name'" clause per EvaluationType member. The grid can then
        ' show the member name instead of the stored number.
        Dim strSQL As String = "SELECT *,EvalType=(CASE EvaluateType "
        For Each evalType As String In [Enum].GetNames(GetType(EvaluationType))
            strSQL &= (" WHEN " & [Enum].Parse(GetType(EvaluationType), evalType) & " THEN '" & evalType & "'")
        Next evalType
        ' Only SurchargeType 0 and 1 get labels, and any other value gives NULL. The WHERE clause
        ' is finished only when a ServiceID is given. Without one the query never runs and the
        ' grid is never bound.
        strSQL &= " END), SurchType=(CASE SurchargeType WHEN 0 THEN 'Per Minute' WHEN 1 THEN 'Per Connection' END) FROM Surcharges WHERE "
        If ServiceID <> "" Then
            strSQL &= ("ServiceID=" & CInt(ServiceID))
            strSQL &= " ORDER BY OrderId"

            myDataset = SQLHelper.ExecuteDataset(CStr(Application("strConn")), strSQL)
            ' The view is read-only; all changes go through EditSurcharge.aspx.
            myDataView.AllowDelete = False
            myDataView.AllowEdit = False
            myDataView.AllowNew = False
            myDataView.Table = myDataset.Tables(0)
            ' Binding runs on every load, postbacks included, so the DataKeys that EditCommand
            ' reads come from this request's query.
            myDataGrid.DataBind()
        End If
    End Sub

    Private Sub butAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles butAdd.Click
        Response.Redirect("EditSurcharge.aspx?ServiceID=" & ServiceID)
    End Sub

    Private Sub myDataGrid_EditCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles myDataGrid.EditCommand
        ' Uses the grid's key for the clicked row as the ID and keeps the ServiceID so the editor
        ' can return here.
        Response.Redirect("EditSurcharge.aspx?ID=" & myDataGrid.DataKeys(e.Item.ItemIndex) & "&ServiceID=" & ServiceID)
    End Sub

End Class
End Namespace
