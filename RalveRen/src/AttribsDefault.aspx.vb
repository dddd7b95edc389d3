' Lists the custom attributes of one service or customer, picked by ServiceID or CustomerID in the
' query string, as a read-only grid. Each row also gets an EvalType column that turns the stored
' EvaluateType number back into its EvaluationType name. The Add button and the grid's Edit
' command both hand the owner IDs on to edit.aspx. Edit also passes the row's ID; Add passes no
' ID.
Namespace RalveRen
Public Enum EvaluationType As Integer
    EqualTo
    NotEqualTo
    LessThan
    LessThanOrEqual
    GreaterThan
    GreaterThanOrEqual
    ''' <summary>
    ''' Contains, StartsWith and EndsWith are numbered 20, 21 and 22. This leaves a gap after
    ''' GreaterThanOrEqual, which is 5.
    ''' </summary>
    Contains = 20
    StartsWith
    EndsWith
End Enum
Public Class AttribsDefault
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' These are filled from the query string on every request. Page_Load runs before the click
    ''' handlers, so those handlers can use them.
    ''' </summary>
    Public ServiceID As String
    Public CustomerID As String

    Protected myDataset As New DataSet
    Protected myDataView As New DataView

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
        ServiceID = Request.QueryString("ServiceID")
        CustomerID = Request.QueryString("CustomerID")

        Dim strSQL As String = "SELECT *,EvalType=(CASE EvaluateType "
        ' Adds one WHEN clause for each enum name, with the member written as its number. For
        ' example, Contains gives " WHEN 20 THEN 'Contains'".
        For Each sEvalType As String In [Enum].GetNames(GetType(EvaluationType))
            strSQL += " WHEN " & [Enum].Parse(GetType(EvaluationType), sEvalType) & " THEN '" & sEvalType & "'"
        Next
        strSQL += " END) FROM CustomAttribs WHERE "

        ' ServiceID takes priority over CustomerID. If neither is given, the page returns before
        ' any query, and nothing is bound.
        If ServiceID <> "" Then
            strSQL += "ServiceID=" & CLng(ServiceID)
        ElseIf CustomerID <> "" Then
            strSQL += "CustomerID=" & CLng(CustomerID)
        Else : Exit Sub
        End If
        strSQL += " ORDER BY OrderId"

        myDataset = DataAccess.SQLHelper.ExecuteDataset(Application("strConn"), strSQL)

        myDataView.AllowDelete = False
        myDataView.AllowEdit = False
        myDataView.AllowNew = False

        ' The view must be attached to the table before DataBind, or the grid gets no rows.
        myDataView.Table = myDataset.Tables(0)

        myDataGrid.DataBind()
    End Sub

    Protected WithEvents butAdd As System.Web.UI.WebControls.Button

    Protected WithEvents myDataGrid As System.Web.UI.WebControls.DataGrid

    Private Sub butAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles butAdd.Click
        ' No ID is passed, so the edit page opens in new-record mode.
        Server.Transfer("edit.aspx?ServiceID=" & ServiceID & "&CustomerID=" & CustomerID)
    End Sub

    Private Sub myDataGrid_EditCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles myDataGrid.EditCommand
        ' DataKeys gives the key of the clicked row. That key becomes ID, which puts the edit page
        ' into update mode.
        Response.Redirect("edit.aspx?ID=" & myDataGrid.DataKeys(e.Item.ItemIndex) & "&ServiceID=" & ServiceID & "&CustomerID=" & CustomerID)
    End Sub

End Class
End Namespace
