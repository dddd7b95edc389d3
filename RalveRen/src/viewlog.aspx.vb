Imports DataAccess

Namespace RalveRen
''' <summary>
''' Shows the newest rows of ErrorLog in a paged, sortable grid. The number of rows comes from
''' txtNumRows. The sort and page index are kept in ViewState across postbacks.
''' </summary>
Public Class viewlog
    Inherits System.Web.UI.Page
    Protected WithEvents myDataGrid As System.Web.UI.WebControls.DataGrid
    Protected myDataset As New DataSet
    Protected myDataView As New DataView
    Protected WithEvents txtNumRows As System.Web.UI.WebControls.TextBox
    Protected WithEvents butRefresh As System.Web.UI.WebControls.Button
    Protected WithEvents RequiredFieldValidator1 As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents CompareValidator1 As System.Web.UI.WebControls.CompareValidator
    Protected WithEvents butClear As System.Web.UI.WebControls.Button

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
        Session("HelpPage") = "reference/service.aspx"
        Session("CurrentPage") = "../Settings/viewlog.aspx"

        ' This runs on every request before any click handler. Refresh, paging and sorting all use
        ' the current row count, and the postback alone reloads the data. Val reads the leading
        ' number, so "25abc" gives 25, an empty box gives 0 (TOP 0, an empty grid), and "2.5"
        ' rounds to 2.
        myDataset = SQLHelper.ExecuteDataset(CStr(Application("strConn")), "SELECT TOP " & CInt(Val(Me.txtNumRows.Text)) & " * FROM ErrorLog ORDER BY ID DESC")
        myDataView.AllowDelete = False
        myDataView.AllowEdit = False
        myDataView.AllowNew = False
        myDataView.Table = myDataset.Tables(0)


        ' The defaults are set only on the first load. Later postbacks keep the sort and page
        ' chosen by the user.
        If Page.IsPostBack = False Then
            Me.ViewState("SortBy") = "ID DESC"
            Me.ViewState("PageIndex") = 0
        End If

        UpdateGrid()

    End Sub

    Private Sub myDataGrid_PageIndexChanged(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridPageChangedEventArgs) Handles myDataGrid.PageIndexChanged
        'update to new page idx
        Me.ViewState("PageIndex") = e.NewPageIndex
        UpdateGrid()
    End Sub

    Private Sub myDataGrid_SortCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs) Handles myDataGrid.SortCommand
        Dim strSortExt As String
        ' Clicking the same column twice toggles direction. The initial sort is "ID DESC", so
        ' clicking ID stores "ID" (ascending), and clicking it again stores "ID DESC".
        If Me.ViewState("SortBy") = e.SortExpression Then
            strSortExt = " DESC"
        End If
        Me.ViewState("SortBy") = e.SortExpression & strSortExt
        UpdateGrid()
    End Sub

    Private Sub UpdateGrid()
        ' Goes back to page 0 when the saved page starts past the last row. With PageSize 10, page
        ' 3 starts at row 30, so if only 25 rows are now loaded the index resets. This keeps
        ' CurrentPageIndex within the page count.
        If CInt(Me.ViewState("PageIndex")) * Me.myDataGrid.PageSize >= Me.myDataView.Count Then Me.ViewState("PageIndex") = 0
        Me.myDataGrid.CurrentPageIndex = CInt(Me.ViewState("PageIndex"))
        ' The sort is set on the view before binding, so the grid pages through rows that are
        ' already sorted.
        Me.myDataView.Sort = CStr(Me.ViewState("SortBy"))
        Me.myDataGrid.DataBind()
    End Sub

    Private Sub myDataGrid_EditCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles myDataGrid.EditCommand
        ' Opens edit.aspx with the grid's key for the clicked row.
        Response.Redirect("edit.aspx?ID=" & myDataGrid.DataKeys(e.Item.ItemIndex))
    End Sub

    Private Sub butRefresh_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles butRefresh.Click

    End Sub

    Private Sub butClear_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles butClear.Click
        ' The request is handed to commands.aspx on the server without a redirect, so the browser
        ' address stays on this page.
        Server.Transfer("commands.aspx")
    End Sub
End Class
End Namespace
