Namespace RalveRen
Public Class VoIPPricesDefault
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
    ''' <summary>
    ''' Read from the query string on every request; left empty when the parameter is missing.
    ''' </summary>
    Dim ServiceID As String

    Protected WithEvents butAdd As System.Web.UI.WebControls.Button

#Region " Page Code "

    Public DataSet1 As New DataSet
    Protected WithEvents DataGrid1 As System.Web.UI.WebControls.DataGrid
    Protected WithEvents lnkGoBack As System.Web.UI.WebControls.HyperLink
    Protected WithEvents btnUpload As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents btnDeleteAll As System.Web.UI.WebControls.Button

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Session("HelpPage") = "reference/voip.aspx"
        Session("CurrentPage") = "../VoIPPrices/default.aspx"
        ServiceID = Request.QueryString("ServiceID")

        ' Without a ServiceID the links and buttons stay unset, but Page_PreRender still runs and
        ' queries with Val("") = 0.
        If ServiceID = "" Then Exit Sub

        lnkGoBack.NavigateUrl = "../Services/edit.aspx?ID=" & ServiceID

        ' Val turns the ID into a number for the pop-up URL, so "12x" becomes 12.
        btnUpload.Attributes.Add("onclick", "window.open('UploadVoIP.aspx?ServiceID=" & Val(ServiceID) & "','Upload','width=500,height=300,left=100,top=150');return false")

        ' Cancelling the confirm box stops the postback, so btnDeleteAll_Click does not run.
        btnDeleteAll.Attributes.Add("onclick", "return confirm (""Are you sure you want to delete all records?"");")

    End Sub

    ''' <summary>
    ''' PreRender runs after the click handlers, so the rows are loaded and bound after any Delete
    ''' All or page change of this request, and the grid shows the current table.
    ''' </summary>
    Private Sub Page_PreRender(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.PreRender
        Dim SQL As String = "SELECT * FROM VoIPPrices WHERE ServiceID=" & Val(ServiceID) & " ORDER BY CountryCode"
        Try
            DataSet1 = DataAccess.SQLHelper.ExecuteDataset(Application("strConn"), SQL)
            DataGrid1.DataBind()
        Catch myException As Exception
            Server.Transfer("../Main/error.aspx?message=" & Server.UrlEncode(myException.Message))
        End Try
    End Sub

    Private Sub butAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles butAdd.Click
        Response.Redirect("EditVoIP.aspx?ServiceID=" & ServiceID)
    End Sub

    Private Sub DataGrid1_EditCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles DataGrid1.EditCommand
        ' DataKeys is indexed by the row's position on the current grid page and gives that row's
        ' key, which is sent on as ID together with the service.
        Response.Redirect("EditVoIP.aspx?ID=" & DataGrid1.DataKeys(e.Item.ItemIndex) & "&ServiceID=" & ServiceID)
    End Sub

    ''' <summary>
    ''' DataSet1 has not yet been filled at this point in the request; the index set here takes
    ''' effect when Page_PreRender rebinds with the loaded rows.
    ''' </summary>
    Private Sub DataGrid1_PageIndexChanged(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridPageChangedEventArgs) Handles DataGrid1.PageIndexChanged
        DataGrid1.CurrentPageIndex = e.NewPageIndex
        DataGrid1.DataKeyField = "ID"
        DataGrid1.DataSource = DataSet1
        DataGrid1.DataBind()
    End Sub

    Private Sub btnDeleteAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDeleteAll.Click
        Try
            ' Val keeps the ServiceID numeric inside the statement; Page_PreRender refreshes the
            ' grid afterwards.
            Dim SQL As String = "Delete From VoIPPrices where ServiceID = " & Val(ServiceID)
            DataAccess.SQLHelper.ExecuteNonQuery(Application("strConn"), SQL)
        Catch myException As Exception
            Server.Transfer("../Main/error.aspx?message=" & Server.UrlEncode(myException.Message))
        End Try
    End Sub

#End Region

End Class
End Namespace
