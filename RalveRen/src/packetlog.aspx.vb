Imports System.Web.UI.WebControls
Imports System.Web.UI
Imports MelretroLib.Utility
Imports DataAccess

Namespace RalveRen
''' <summary>
''' Summary description for packetlog.
''' </summary>
Public Class PacketLogReport
	Inherits System.Web.UI.Page

    Protected WithEvents txtEndDate As System.Web.UI.WebControls.TextBox
    Protected WithEvents Label5 As System.Web.UI.WebControls.Label
    Protected WithEvents RequiredFieldValidator4 As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents RequiredFieldValidator1 As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents txtPageSize As System.Web.UI.WebControls.TextBox
    Protected WithEvents Label1 As System.Web.UI.WebControls.Label
    Protected WithEvents butQuery As System.Web.UI.WebControls.Button
    Protected WithEvents txtStartDate As System.Web.UI.WebControls.TextBox
    Protected WithEvents drpSum As System.Web.UI.WebControls.DropDownList
    Protected WithEvents Label4 As System.Web.UI.WebControls.Label
    Protected WithEvents butStartCal As System.Web.UI.WebControls.ImageButton
    Protected WithEvents drpGroupBy As System.Web.UI.WebControls.DropDownList
    Protected WithEvents butEndCal As System.Web.UI.WebControls.ImageButton
    Protected WithEvents RangeValidator2 As System.Web.UI.WebControls.RangeValidator
    Protected WithEvents myDataGrid As System.Web.UI.WebControls.DataGrid
    Protected WithEvents Label3 As System.Web.UI.WebControls.Label
    Protected WithEvents Label2 As System.Web.UI.WebControls.Label
    Protected WithEvents RangeValidator1 As System.Web.UI.WebControls.RangeValidator
    ''' <summary>
    ''' Both fields are rebuilt on every request, because Page_Load reruns the PacketLog query
    ''' before any grid event handler runs.
    ''' </summary>
    Public myDataSet As New DataSet
    Public myDataView As New DataView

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

		'Put user code to initialize the page here
		Session("CurrentPage") = "../Reports/packetlog.aspx"

		' Each image button opens the calendar popup with ctrl naming the textbox to fill.
		' Returning false stops the button's own postback.
		butStartCal.Attributes.Add("onclick", "cal=window.open('../Utility/calendar.aspx?ctrl=Form1.txtStartDate','calendar','width=180,height=150,left=200,top=170');cal.focus();return false;")
		butEndCal.Attributes.Add("onclick", "cal=window.open('../Utility/calendar.aspx?ctrl=Form1.txtEndDate','calendar','width=180,height=150,left=200,top=190');cal.focus();return false;")

		Dim strConn As String = CType(Application("strConn"), String)
		Dim strSelect As String
		Dim strWhere As String
		Dim strGroupBy As String
		Dim CharDelimiter As String
		' A connection string containing "jet" gets # date delimiters; any other gets single
		' quotes. For example, "Provider=Microsoft.Jet.OLEDB..." selects "#".
		If strConn.ToLower.IndexOf("jet") <> -1 Then
			CharDelimiter = "#"
		Else
			CharDelimiter = "'"
		End If


        ' On first load both dates default to today. The dropdowns are then filled from the table
        ' schema.
        If Not Page.IsPostBack Then
            txtStartDate.Text = Now.Date
            txtEndDate.Text = Now.Date


            Dim schemaDataset As DataSet
            ' Only nullable PacketLog columns are offered for grouping.
            schemaDataset = SQLHelper.ExecuteDataset(strConn, "SELECT Column_Name FROM INFORMATION_SCHEMA.Columns WHERE Table_Name='PacketLog' AND IS_Nullable='YES'")

            Dim i As Integer
            For i = 0 To schemaDataset.Tables.Item(0).Rows.Count - 1
                Dim myDataRow As DataRow = schemaDataset.Tables.Item(0).Rows(i)
                drpGroupBy.Items.Add(myDataRow.Item("Column_Name"))
            Next
            schemaDataset.Dispose()

            ' Only int columns are offered for summing, because they feed SUM in the grouped
            ' query.
            schemaDataset = SQLHelper.ExecuteDataset(strConn, "SELECT Column_Name FROM INFORMATION_SCHEMA.Columns WHERE Table_Name='PacketLog' AND [DATA_TYPE]='int'")

            For i = 0 To schemaDataset.Tables.Item(0).Rows.Count - 1
                Dim myDataRow As DataRow = schemaDataset.Tables.Item(0).Rows(i)
                drpSum.Items.Add(myDataRow.Item("Column_Name"))
            Next
            schemaDataset.Dispose()
        End If

        ' Without grouping every column is selected. With grouping on column A and sum column B,
        ' the query becomes "[A],SUM([B]) AS [B] ... GROUP BY [A]", so the sum column keeps B's
        ' name.
        strSelect = "*"
        If drpGroupBy.SelectedItem.Text <> "None" Then
            strGroupBy = " GROUP BY " & QuoteIdentifier(drpGroupBy.SelectedItem.Text)
            strSelect = QuoteIdentifier(drpGroupBy.SelectedItem.Text) & ",SUM(" & QuoteIdentifier(drpSum.SelectedItem.Text) & ") AS " & QuoteIdentifier(drpSum.SelectedItem.Text)
        End If

        ' The delimiter is stripped from the typed dates so it cannot end the literal early. The
        ' range runs from 12:00:00 am on the start day to 11:59:59 pm on the end day, so equal
        ' dates cover one whole day.
        strWhere = " WHERE [Date] >= " & CharDelimiter & txtStartDate.Text.Replace(CharDelimiter, "") & " 12:00:00 am" & CharDelimiter & " AND [Date] <= " & CharDelimiter & txtEndDate.Text.Replace(CharDelimiter, "") & " 11:59:59 pm" & CharDelimiter

		myDataSet = SQLHelper.ExecuteDataset(CType(Application("strConn"), String), "Select " & strSelect & " From PacketLog WITH (NOLOCK) " & strWhere & strGroupBy)
		myDataView.Table = myDataSet.Tables.Item(0)


		myDataGrid.DataSource = myDataView
        ' The default sort by [Date] is applied only on first load; later requests take their sort
        ' from ViewState or a sort click.
        If Not Page.IsPostBack Then
            myDataView.ApplyDefaultSort = True
            myDataView.Sort = "[Date]"
        End If

		' When the typed page size differs from the grid's, the stored sort is reapplied and
		' paging restarts at page 0. This avoids an index beyond the new last page. CDbl throws on
		' non-numeric text.
		If myDataGrid.PageSize <> CDbl(txtPageSize.Text) Then
			myDataView.Sort = Me.ViewState("SortBy")
			myDataGrid.CurrentPageIndex = 0
			myDataGrid.PageSize = txtPageSize.Text
		End If

		myDataGrid.DataBind()
	End Sub

	Private Sub myDataGrid_SortCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs) Handles myDataGrid.SortCommand
		' The clicked column is stored so that page changes keep the same order. Clicking the same
		' column again does not reverse it.
		myDataView.Sort = e.SortExpression

		Me.ViewState("SortBy") = myDataView.Sort

		myDataGrid.DataBind()
	End Sub

	Private Sub myDataGrid_PageIndexChanged(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridPageChangedEventArgs) Handles myDataGrid.PageIndexChanged
		' Page_Load has already bound the grid, so it is rebound here with the new page and the
		' stored sort.
		myDataGrid.CurrentPageIndex = e.NewPageIndex
		myDataView.Sort = Me.ViewState("SortBy")
		myDataGrid.DataBind()
	End Sub

	''' <summary>
	''' Brackets make any column name from the dropdowns a single identifier. A closing bracket is
	''' doubled, so a]b becomes [a]]b].
	''' </summary>
	Private Shared Function QuoteIdentifier(ByVal name As String) As String
		Return "[" & name.Replace("]", "]]") & "]"
	End Function

End Class
End Namespace
