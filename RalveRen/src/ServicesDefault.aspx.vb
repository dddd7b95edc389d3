' Lists the operator's company services in a sortable, pageable grid and sends add and edit
' actions to the edit page. Each request re-queries the Services table into a dataset and wraps
' its first table in a read-only view. UpdateGrid then rebinds the grid using the page index and
' sort expression kept in ViewState. The page and sort handlers only update ViewState and rebind,
' so ViewState must be seeded on the first load before UpdateGrid runs.
Imports system.Data.SqlClient
Imports system.Data.OleDb
Imports DataAccess

Namespace RalveRen
Public Class ServicesDefault
    Inherits System.Web.UI.Page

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

    Protected WithEvents butAdd As System.Web.UI.WebControls.Button
    Protected WithEvents myDataGrid As System.Web.UI.WebControls.DataGrid
#Region "variables"


    Protected myDataset As New DataSet
    Protected myDataView As New DataView


#End Region


    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Session("HelpPage") = "reference/service.aspx"
        Session("CurrentPage") = "../Services/default.aspx"

        ' The count is cast to Boolean, so zero matching companies gives False and any positive
        ' count gives True.
        Dim exist As Boolean
        Try
            exist = CType(SQLHelper.ExecuteScalar(CType(Application("strConn"), String), "SELECT count(Name) FROM Companies WHERE ID=" & Session("OperatorCompany")), Boolean)


        Catch ex As Exception
            Server.Transfer("../Main/error.aspx?message=" & Server.UrlEncode(ex.Message))
        End Try
        If exist = False Then
            Response.Redirect("../Main/error.aspx?message='No companies are defined, or default company not found. Please create new company (Settings Menu) or select another default company for this Operator.'")
        End If

        ' This runs on every request, postbacks included; the CASE turns the D, H and M duration
        ' codes into readable names, and any other code yields NULL.
        myDataset = SQLHelper.ExecuteDataset(CType(Application("strConn"), String), "SELECT *, DurationTypeName = CASE DurationType WHEN 'D' THEN 'Day' WHEN 'H' THEN 'Hour' WHEN 'M' THEN 'Minute' END FROM Services WHERE CompanyID=" & Session("OperatorCompany") & " ORDER BY Name")
        myDataView.AllowDelete = False
        myDataView.AllowEdit = False
        myDataView.AllowNew = False
        myDataView.Table = myDataset.Tables(0)

        If Not Page.IsPostBack Then
            ViewState("SortBy") = "Name"
            ViewState("PageIndex") = 0
        End If


        UpdateGrid()
    End Sub

    Private Sub butAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles butAdd.Click
        Response.Redirect("edit.aspx")
    End Sub

    Private Sub myDataGrid_PageIndexChanged(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridPageChangedEventArgs) Handles myDataGrid.PageIndexChanged
        ViewState("PageIndex") = e.NewPageIndex
        UpdateGrid()
    End Sub

    Private Sub myDataGrid_SortCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs) Handles myDataGrid.SortCommand
        Dim sortOrder As String
        ' Clicking the same column twice toggles the order: "Name" becomes "Name DESC". A third
        ' click compares "Name DESC" with "Name", finds no match, and goes back to ascending.
        If ViewState("SortBy") = e.SortExpression Then 'Get the current Sort Order
            sortOrder = " DESC"
        End If
        ViewState("SortBy") = e.SortExpression & sortOrder
        UpdateGrid()
    End Sub

    Private Sub UpdateGrid()
        ' Paging and sorting survive postbacks through ViewState, while the rows themselves are
        ' re-read.
        myDataGrid.CurrentPageIndex = CType(ViewState("PageIndex"), Integer)
        myDataView.Sort = CType(ViewState("SortBy"), String)
        myDataGrid.DataBind()
    End Sub


    Private Sub myDataGrid_EditCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles myDataGrid.EditCommand
        ' DataKeys is indexed by the row's position on the current grid page.
        Response.Redirect("edit.aspx?ID=" & myDataGrid.DataKeys(e.Item.ItemIndex))
    End Sub

    Private Sub Page_Unload(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Unload
        myDataset.dispose()

    End Sub

End Class

End Namespace
