Namespace RalveRen
Public Class VoIPEdit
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
    ''' IDNum is the record ID taken from the query string, and an empty value means a new price is
    ''' being added. Both fields are set again in Page_Load on every request, because the page
    ''' instance does not persist between postbacks.
    ''' </summary>
    Dim IDNum As String
    Dim ServiceID As String
    Protected WithEvents txtPrice As System.Web.UI.WebControls.TextBox
    Protected WithEvents lnkGoBack As System.Web.UI.WebControls.HyperLink
    Protected WithEvents RequiredFieldValidator2 As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents txtCountryCode As System.Web.UI.WebControls.TextBox
    Protected WithEvents CompareValidator1 As System.Web.UI.WebControls.CompareValidator
    Protected WithEvents butDelete As System.Web.UI.WebControls.Button
    Protected WithEvents litMessage As System.Web.UI.WebControls.Literal
    Protected WithEvents butSave As System.Web.UI.WebControls.Button
    Protected WithEvents RequiredFieldValidator1 As System.Web.UI.WebControls.RequiredFieldValidator

    ''' <summary>
    ''' Load runs before the button click events on a postback, so IDNum and ServiceID are already
    ''' set when butSave_Click or butDelete_Click reads them.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        IDNum = Request.QueryString("ID")
        Session("CurrentPage") = "../VoIPPrices/edit.aspx?ID=" & IDNum
        ServiceID = Request.QueryString("ServiceID")

        lnkGoBack.NavigateUrl = "default.aspx?ID=" & ServiceID

        ' The boxes are filled only on the first request. On a postback they keep the user's edits
        ' from view state, which a reload would overwrite.
        If Not Page.IsPostBack Then
            If IDNum = "" Then
                butDelete.Visible = False
            Else
                ' The browser confirm returns false on Cancel, which stops the postback, so
                ' butDelete_Click does not run.
                butDelete.Attributes.Add("onclick", "return confirm (""Are you sure?"");")
                ' Val keeps the leading number and drops the rest, so "12abc" gives 12 and "abc"
                ' gives 0.
                Dim SQL As String = "SELECT * FROM VoIPPrices WHERE ID=" & Val(IDNum)
                Try
                    Dim dataSet1 As DataSet = DataAccess.SQLHelper.ExecuteDataset(Application("strConn"), SQL)
                    ' Rows(0) throws when no record has this ID, and the Catch below then sends
                    ' the user to the error page.
                    Dim myRow As DataRow = dataSet1.Tables(0).Rows(0)

                    txtCountryCode.Text = myRow("CountryCode")
                    txtPrice.Text = myRow("Price")
                Catch myException As Exception
                    ' Server.Transfer ends the current request, so execution does not continue
                    ' past it.
                    Server.Transfer("../Main/error.aspx?message=" & Server.UrlEncode(myException.Message))
                End Try
            End If
            Utility.SetFocus(txtCountryCode)
        End If
    End Sub

    ''' <summary>
    ''' An empty IDNum inserts a row for ServiceID, and any other value updates that row. The price
    ''' goes through Val, so "abc" is stored as 0 and "1,5" as 1.
    ''' </summary>
    Private Sub butSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles butSave.Click
        Dim SQL As String
        If IDNum = "" Then
            SQL = "INSERT INTO VoIPPrices (CountryCode,Price,ServiceID) VALUES (@CountryCode, " & Val(txtPrice.Text) & "," & Val(ServiceID) & ")"
        Else
            SQL = "UPDATE VoIPPrices SET CountryCode=@CountryCode,Price=" & Val(txtPrice.Text) & " WHERE ID=" & Val(IDNum)
        End If
        Try
            Dim conn As New System.Data.SqlClient.SqlConnection(Application("strConn"))
            Dim cmd As New System.Data.SqlClient.SqlCommand(SQL, conn)
            ' Only the country code is sent as a parameter, and the other values are already
            ' numbers built into the SQL text.
            cmd.Parameters.Add("@CountryCode", txtCountryCode.Text)
            conn.Open()
            ' The inner Finally closes the connection even if the command throws, and the outer
            ' Catch then handles the error.
            Try
                cmd.ExecuteNonQuery()
            Finally
                conn.Close()
            End Try
        Catch myException As Exception
            Server.Transfer("../Main/error.aspx?message=" & Server.UrlEncode(myException.Message))
        End Try
        ' This is reached only when the save succeeds, because the error path has already
        ' transferred away.
        Server.Transfer("default.aspx?ID=" & ServiceID)
    End Sub

    Private Sub butDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles butDelete.Click
        Dim SQL As String = "DELETE FROM VoIPPrices WHERE ID=" & Val(IDNum)
        Try
            DataAccess.SQLHelper.ExecuteNonQuery(Application("strConn"), SQL)
        Catch myException As Exception
            Server.Transfer("../Main/error.aspx?message=" & Server.UrlEncode(myException.Message))
        End Try
        Server.Transfer("default.aspx?ID=" & ServiceID)

    End Sub

End Class
End Namespace
