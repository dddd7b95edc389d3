Imports DataAccess

Namespace RalveRen
Public Class EditLogin
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Holds the "ID" query-string value. Empty means a new login is being added; any other value
    ''' is the numeric ID of the Logins row being edited.
    ''' </summary>
    Dim IDNum As String
    Dim CustomerID As String
    Dim Realm As String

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

        ' Page_Load runs on every request, postbacks included, and before the button click
        ' handlers. So IDNum and CustomerID are always re-read here before butSave_Click,
        ' butDelete_Click or GoBack use them.
        IDNum = Request.QueryString("ID")
        CustomerID = Request.QueryString("CustomerID")
        If Me.Page.IsPostBack = False Then
            If IDNum = "" Then
                butDelete.Visible = False
                Utility.SetFocus(txtLoginID)
            Else
                ' If the user cancels the browser confirm dialog, the handler returns false and
                ' the delete postback never happens.
                butDelete.Attributes.Add("onclick", "return confirm (""Are you sure?"");")
                Dim ds As DataSet = Nothing
                Try
                    ' Any failure here goes to the error page through the Catch: CInt on a
                    ' non-numeric ID, a database error, or Rows(0) when no row matches.
                    ds = SQLHelper.ExecuteDataset(Application("strConn"), "SELECT * FROM Logins WHERE ID=" & CInt(IDNum))
                    Dim dr As DataRow = ds.Tables(0).Rows(0)
                    txtLoginID.Text = CStr(dr("LoginID"))
                    txtPassword.Text = CStr(dr("Password"))
                    ' The LoginID cannot be edited on an existing login, so only the password is
                    ' typed in and focus goes there.
                    txtLoginID.Enabled = False
                    Utility.SetFocus(txtPassword)
                Catch ex As Exception
                    Server.Transfer("../Main/error.aspx?message=" & Server.UrlEncode(ex.Message))
                Finally
                    If Not ds Is Nothing Then
                        ds.Dispose()
                    End If
                End Try
            End If

            '---------------------------------------------------------
            'Must check Session variable first.
            '- If Realm = "", then no realm at all.
            '- If Realm = "<X>", then user should not add to it (but they added it once and then removed realm setting).
            If Session("Realm") = "" Then
                lblRealm.Visible = False
            Else
                lblRealm.Text = "The Realm '" & Session("Realm") & "' will be added to the LoginID you enter here."

                ' InStr is 1-based and returns 0 when the text is absent. For "bob@x" with realm
                ' "@x", InStr gives 4, so i is 3 and Left keeps "bob". When the realm is missing
                ' (i = -1) or at position 1 (i = 0), the text is left unchanged.
                Dim i As Integer = InStr(txtLoginID.Text, CStr(Session("Realm"))) - 1
                If i > 0 Then
                    'Loginname includes @<realm>. If we are editing the loginname, strip the @<realm> part.
                    txtLoginID.Text = Left(txtLoginID.Text, i)
                End If
            End If
        End If
    End Sub

    Private Sub butSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles butSave.Click
        Utility.FixApostrophe(Page)

        Dim strSQL As String
        If IDNum = "" Then
            Dim count As Integer
            ' The duplicate check uses the same typed text plus Session("Realm") form that the
            ' INSERT stores.
            strSQL = "SELECT COUNT(*) FROM Logins WHERE LoginID='" & Me.txtLoginID.Text & Session("Realm") & "'"
            Try
                count = CInt(SQLHelper.ExecuteScalar(Application("strConn"), strSQL))
            Catch ex As Exception
                Server.Transfer("../Main/error.aspx?message=" & Server.UrlEncode(ex.Message))
            End Try
            ' If the scalar query failed, count is still 0 here, but the Catch has already
            ' transferred away.
            If count <> 0 Then  ' Then an entry already exists.
                litError.Text = "This Login ID is in use. Please select another ID."
                Exit Sub
            End If
            strSQL = "INSERT INTO Logins (CustomerID,LoginID,[Password]) VALUES (" & CInt(CustomerID) & ",'" & Me.txtLoginID.Text & Session("Realm") & "','" & Me.txtPassword.Text & "')"
        Else
            ' The LoginID is rebuilt as the text plus the realm. This is why Page_Load strips the
            ' realm before showing the value.
            strSQL = "UPDATE Logins SET LoginID='" & Me.txtLoginID.Text & Session("Realm") & "',[Password]='" & Me.txtPassword.Text & "' WHERE ID=" & CInt(IDNum)
        End If
        Try
            SQLHelper.ExecuteNonQuery(Application("strConn"), strSQL)
        Catch ex As Exception
            Server.Transfer("../Main/error.aspx?message=" & Server.UrlEncode(ex.Message))
        End Try

        GoBack()
    End Sub

    Private Sub butDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles butDelete.Click
        Try
            SQLHelper.ExecuteNonQuery(Application("strConn"), "DELETE FROM Logins WHERE ID=" & CInt(IDNum))
        Catch ex As Exception
            Server.Transfer("../Main/error.aspx?message=" & Server.UrlEncode(ex.Message))
        End Try
        GoBack()
    End Sub

    Private Sub GoBack()
        ' Every exit path (save, delete, cancel) returns to the login list for the same customer,
        ' keeping CustomerID in the query string.
        Server.Transfer("default.aspx?CustomerID=" & CustomerID)
    End Sub

    Private Sub lnkCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lnkCancel.Click
        GoBack()
    End Sub

End Class
End Namespace
