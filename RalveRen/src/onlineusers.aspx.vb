Imports System.Web.UI.WebControls
Imports System.Web.UI
Imports DataAccess
Imports MelretroLib.Utility

Namespace RalveRen
''' <summary>
''' Summary description for onlineusers.
''' </summary>
Public Class OnlineUsersReport
    Inherits System.Web.UI.Page

    Protected WithEvents myDataGrid As System.Web.UI.WebControls.DataGrid
    Protected WithEvents lnkRefresh As System.Web.UI.WebControls.LinkButton
    Protected WithEvents chkAutorefresh As System.Web.UI.WebControls.CheckBox
    Protected WithEvents txtSeconds As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtLoginID As System.Web.UI.WebControls.TextBox
    Protected WithEvents Label2 As System.Web.UI.WebControls.Label
    Protected WithEvents butRemove As System.Web.UI.WebControls.Button
    Protected WithEvents lblNumLogins As System.Web.UI.WebControls.Label
	Protected WithEvents Label1 As System.Web.UI.WebControls.Label
	Protected myDataset As New DataSet
	Protected myDataView As New DataView

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Put user code to initialize the page here
        Session("CurrentPage") = "../Reports/onlineusers.aspx"

        'If Autorefresh Checkbox is checked then refresh the web page...
        If chkAutorefresh.Checked = True Then
            Response.Write("<SCRIPT language=""JavaScript"">" & ControlChars.NewLine)
            Response.Write("<!--" & ControlChars.NewLine)
            Response.Write("setTimeout(""" & Page.GetPostBackEventReference(lnkRefresh) & """," & CDbl(txtSeconds.Text) * 1000 & ");" & ControlChars.NewLine)
            Response.Write("//-->" & ControlChars.NewLine)
            Response.Write("</SCRIPT>" & ControlChars.NewLine)
        End If

        'Connect = Customer Login
		myDataSet = SQLHelper.ExecuteDataset(CType(Application("strConn"), String), " Select Co.*, Cu.FName, Cu.LName From Connected AS Co WITH (NOLOCK) " & _
			" JOIN Customers AS Cu WITH (NOLOCK) ON Cu.ID = Co.CustomerID")
        ' The view is made read-only before it is bound, so the grid can only display the rows of
        ' the Connected/Customers join, which is rerun on every request.
        myDataView.AllowDelete = False
        myDataView.AllowEdit = False
        myDataView.AllowNew = False
        myDataView.Table = myDataSet.Tables.Item(0)

        ' Defaults are set only on the first request: sort by LoginID and show page 0. Later
        ' postbacks keep these in ViewState and leave binding to the event handlers.
        If Not Page.IsPostBack Then
            Me.ViewState("SortBy") = "LoginID"
            Me.ViewState("PageIndex") = 0

            UpdateGrid()
        End If
        ' This is the total number of connected rows across all grid pages, not just the rows on
        ' the current page.
        lblNumLogins.Text = myDataSet.Tables.Item(0).Rows.Count
    End Sub

    Private Sub myDataGrid_PageIndexChanged(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridPageChangedEventArgs) Handles myDataGrid.PageIndexChanged
        ' The new index goes into ViewState so that UpdateGrid, and any later sort, stays on this
        ' page.
        Me.ViewState("PageIndex") = e.NewPageIndex
        UpdateGrid()
    End Sub

    Private Sub myDataGrid_SortCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs) Handles myDataGrid.SortCommand
		Dim DirectionSort As String
        ' Clicking the same column twice flips the order. A stored "LoginID" equals the click, so
        ' " DESC" is appended. On a third click the stored "LoginID DESC" no longer matches, so
        ' DirectionSort stays Nothing and the sort goes back to ascending.
        If Me.ViewState.Item("SortBy") = e.SortExpression Then
			DirectionSort = " DESC"
		End If

		Me.ViewState("SortBy") = e.SortExpression & DirectionSort
		UpdateGrid()
    End Sub

    Private Sub UpdateGrid()

        ' UpdateGrid depends on Page_Load having already reloaded myDataView. It applies the page
        ' and sort stored in ViewState to that view before binding.
        myDataGrid.CurrentPageIndex = Me.ViewState.Item("PageIndex")
        myDataView.Sort = Me.ViewState.Item("SortBy")
        myDataGrid.DataBind()
    End Sub

    Private Sub lnkRefresh_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lnkRefresh.Click
        UpdateGrid()
    End Sub
    Private Sub butRemove_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles butRemove.Click
        ' An empty LoginID box skips the delete and the refresh entirely.
        If txtLoginID.Text <> "" Then
            Try
                ' Single quotes are doubled so that an ID such as O'Neil stays inside the SQL
                ' string literal.
                SQLHelper.ExecuteNonQuery(CType(Application("strConn"), String), "DELETE FROM Connected WHERE LoginID='" & txtLoginID.Text.Replace("'", "''") & "'")
            Catch ex As Exception
                Server.Transfer("../Main/error.aspx?message=" & Server.UrlEncode(ex.Message))
            Finally
                'Refresh Grid
                Response.Write("<SCRIPT language=""JavaScript"">" & ControlChars.NewLine)
                Response.Write("<!--" & ControlChars.NewLine)
                ' The Finally block emits this script whether or not the delete succeeded. The 100
                ' ms post back through lnkRefresh makes Page_Load rerun the query, so the grid no
                ' longer lists the removed row.
                Response.Write("setTimeout(""" & Page.GetPostBackEventReference(lnkRefresh) & """,100);" & ControlChars.NewLine)
                Response.Write("//-->" & ControlChars.NewLine)
                Response.Write("</SCRIPT>" & ControlChars.NewLine)
            End Try
        End If
    End Sub
End Class
End Namespace
