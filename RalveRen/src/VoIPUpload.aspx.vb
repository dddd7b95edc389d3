Namespace RalveRen
Public Class VoIPUpload
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

#Region " Page Code "
    Protected WithEvents RequiredFieldValidator1 As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents FileUploadField As System.Web.UI.HtmlControls.HtmlInputFile
    ''' <summary>
    ''' UnloadScript holds the script written at PreRender. On a postback it reloads the opener
    ''' window and closes this popup. Each failure path clears it so the popup stays open to show
    ''' lblMessage.
    ''' </summary>
    Private UnloadScript As String
    Protected WithEvents btnUpload As System.Web.UI.WebControls.Button
    Protected WithEvents lblMessage As System.Web.UI.WebControls.Label
    Protected WithEvents pnlControls As System.Web.UI.WebControls.Panel

    ''' <summary>
    ''' Load runs before btnUpload_Click, so the handler can still clear this default.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If Not Page.IsPostBack Then UnloadScript = "" Else _
           UnloadScript = "<script language=javascript>" & _
           "window.opener.navigate(window.opener.location);" & _
           "window.close();" & _
           "<" & "/" & "script>"
    End Sub

    Private Sub Page_PreRender(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.PreRender
        Page.RegisterStartupScript("ForUnload", UnloadScript)
    End Sub

    Private Sub btnUpload_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnUpload.Click
        ' PostedFile is Nothing when the request carried no file input.
        If FileUploadField.PostedFile Is Nothing Then
            UnloadScript = ""
            Exit Sub
        End If

        ' No file was provided 
        If FileUploadField.PostedFile.ContentLength = 0 Then
            lblMessage.Text = "Upload file was not provided or file is empty. Please select a valid file."
            lblMessage.Visible = True
            UnloadScript = ""
            Exit Sub
        End If

        Dim ServiceID As String = Request.QueryString("ServiceID")

        ' Get the HttpPostedFile and read it's byte[] 
        Dim postedFile As System.Web.HttpPostedFile = FileUploadField.PostedFile
        Dim iLen As Integer = postedFile.ContentLength
        ' The array has upper bound iLen - 1, which gives exactly ContentLength bytes.
        Dim fileContents(iLen - 1) As Byte

        Try

            postedFile.InputStream.Read(fileContents, 0, iLen)

            postedFile = Nothing

            Dim prices As New Hashtable
            Dim line As String
            Dim StrText As String
            ' ASCII decoding turns every byte above 127 into "?".
            StrText = System.Text.Encoding.ASCII.GetString(fileContents)
            ' Apostrophes are removed, CRLF becomes CR and tabs are dropped. A closing CR is then
            ' added so that every line, including the last, ends in CR.
            StrText = StrText.Replace("'", "")
            StrText = StrText.Replace(Chr(13) & Chr(10), Chr(13))
            StrText = StrText.Replace(Chr(9), "")
            If Right(StrText, 1) <> Chr(13) Then StrText += Chr(13)
            Dim I As Integer
            While StrText.Length > 0
                ' This takes the text up to and including the first CR. For example, "44,0.05" CR
                ' "1,0.02" CR gives line "44,0.05" CR and leaves "1,0.02" CR.
                line = Left(StrText, StrText.IndexOf(Chr(13)) + 1)
                StrText = StrText.Substring(line.Length)
                ' A lone CR left at the very end is a trailing blank line and ends the loop. A
                ' blank line anywhere else splits into one field and fails the check below.
                If StrText.Length = 0 AndAlso line = Chr(13) Then Exit While

                line = Left(line, line.Length - 1)
                I = I + 1
                Dim fields() As String = line.Split(",")
                ' A line must have exactly two numeric fields and a country code not already seen.
                ' For example, "44,0.05" passes, while "44;0.05" or a second "44" fails. Rejection
                ' happens before any database change.
                If fields.Length <> 2 OrElse Not IsNumeric(fields(0).Trim) OrElse Not IsNumeric(fields(1).Trim) OrElse prices.ContainsKey(fields(0).Trim) Then
                    lblMessage.Text = "Invalid file format in line " & I.ToString
                    lblMessage.Visible = True
                    UnloadScript = ""
                    Exit Sub
                Else
                    prices.Add(fields(0).Trim, fields(1).Trim)
                End If
            End While


            Dim SQL As String
            ' Existing prices for the service are deleted only after the whole file has parsed and
            ' holds at least one row.
            If prices.Count > 0 Then
                SQL = "Delete From VoIPPrices where ServiceID = " & Val(ServiceID)
                DataAccess.SQLHelper.ExecuteNonQuery(Application("strConn"), SQL)
            Else
                lblMessage.Text = "File was empty."
                lblMessage.Visible = True
                UnloadScript = ""
                Exit Sub
            End If

            ' Hashtable keys come out in no set order, so the rows are not inserted in file order.
            For Each key As String In prices.Keys
                ' The country code is quoted as text, and the price is inserted as the
                ' already-validated string from the file.
                SQL = "Insert Into VoIPPrices (ServiceID,CountryCode,Price) Values (" & Val(ServiceID) & ",'" & key & "'," & prices(key) & ")"
                DataAccess.SQLHelper.ExecuteNonQuery(Application("strConn"), SQL)
            Next
        Catch myException As Exception
            Server.Transfer("../Main/error.aspx?message=" & Server.UrlEncode(myException.Message))
        End Try
    End Sub

#End Region

End Class
End Namespace
