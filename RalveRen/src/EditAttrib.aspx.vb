' Edits one CustomAttribs row. When ID is in the query string, the existing row is loaded for
' update or delete. Without ID, a new row is created for the service or customer named in the
' query string. Page_Load reads the IDs on every request, and fills the form only on the first
' request. On postback, the Save, Delete and Cancel handlers run afterwards and use those IDs.
' Each of them ends in GoBack, which redirects to default.aspx with the owner ID.
Imports System.Web.UI.WebControls
Imports System.Data
Imports System.Data.SqlClient

Namespace RalveRen
Public Class EditAttrib
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' An empty value means a new record, and it switches Save from UPDATE to INSERT.
    ''' </summary>
    Private IDNum As String
    Public ServiceID As String
    Public CustomerID As String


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
        IDNum = Request.QueryString("ID")
        ServiceID = Request.QueryString("ServiceID")
        CustomerID = Request.QueryString("CustomerID")
        ' Fills the form only on the first request. Doing it on postback would overwrite what the
        ' user typed before Save reads it.
        If Not Page.IsPostBack Then

            ' Each item shows the enum name and holds its number as the value. The list must be
            ' filled before the stored value is selected below.
            For Each sEvalType As String In [Enum].GetNames(GetType(EvaluationType))
                drpEvalType.Items.Add(New ListItem(sEvalType, [Enum].Parse(GetType(EvaluationType), sEvalType)))
            Next
            If IDNum = "" Then
                ' A new record has nothing to delete.
                butDelete.Visible = False
            Else
                ' If the user cancels the browser confirm, the delete postback never happens.
                butDelete.Attributes.Add("onclick", "return confirm (""Are you sure?"");")
                Dim myDataset As Data.DataSet
                Try
                    myDataset = DataAccess.SQLHelper.ExecuteDataset(Application("strConn"), "SELECT * FROM CustomAttribs WHERE ID=" & CLng(IDNum))
                    ' An ID with no matching row makes Rows(0) throw. The Catch block then sends
                    ' the user to the error page.
                    With myDataset.Tables(0).Rows(0)
                        txtAttribName.Text = CType(.Item("AttribName"), String)
                        txtAttribValue.Text = CType(.Item("AttribValue"), String)
                        txtEvalAttrib.Text = CType(.Item("EvaluateAttribName"), String)
                        ' Selects the item whose value equals the stored number. For example, 21
                        ' selects StartsWith.
                        drpEvalType.SelectedIndex = drpEvalType.Items.IndexOf(drpEvalType.Items.FindByValue(CType(.Item("EvaluateType"), String)))
                        txtEvalValue.Text = CType(.Item("EvaluateValue"), String)
                        ' OrderId is read with ToString, so a null in the database shows as empty
                        ' text.
                        txtOrderID.Text = .Item("OrderId").ToString()
                    End With
                Catch ex As Exception
                    Server.Transfer("../Main/error.aspx?message=" & Server.UrlEncode(ex.Message))
                Finally
                    If myDataset IsNot Nothing Then
                        myDataset.Dispose()
                    End If
                End Try
            End If
            Utility.SetFocus(txtAttribName)
        End If
    End Sub

    Protected WithEvents txtAttribName As System.Web.UI.WebControls.TextBox
    Protected WithEvents RequiredFieldValidator1 As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents txtAttribValue As System.Web.UI.WebControls.TextBox
    Protected WithEvents RequiredFieldValidator2 As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents butSave As System.Web.UI.WebControls.Button
    Protected WithEvents butDelete As System.Web.UI.WebControls.Button
    Protected WithEvents litError As System.Web.UI.WebControls.Literal
    Protected WithEvents txtEvalAttrib As System.Web.UI.WebControls.TextBox
    Protected WithEvents drpEvalType As System.Web.UI.WebControls.DropDownList
    Protected WithEvents txtEvalValue As System.Web.UI.WebControls.TextBox

    Private Sub butSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles butSave.Click
        Dim strSQL As String
        If IDNum = "" Then
            strSQL = "INSERT INTO CustomAttribs (ServiceID,CustomerID,AttribName,AttribValue,EvaluateAttribName,EvaluateType,EvaluateValue,OrderId) VALUES ("
            ' The owner's ID goes in its own column, and the other column gets 0. For example,
            ' ServiceID=7 gives "VALUES (7,0,@AttribName,...". With neither ID, nothing is saved
            ' and there is no redirect.
            If ServiceID <> "" Then
                strSQL += CLng(ServiceID) & ",0"
            ElseIf CustomerID <> "" Then
                strSQL += "0," & CLng(CustomerID)
            Else : Exit Sub
            End If
            ' OrderId is written into the SQL as a number or as NULL, chosen by ToSqlInteger.
            strSQL += ",@AttribName,@AttribValue,@EvaluateAttribName,@EvaluateType,@EvaluateValue," & ToSqlInteger(txtOrderID.Text) & ")"
        Else
            ' The update leaves ServiceID and CustomerID as they are.
            strSQL = "UPDATE CustomAttribs SET AttribName=@AttribName,AttribValue=@AttribValue,EvaluateAttribName=@EvaluateAttribName,EvaluateType=@EvaluateType,EvaluateValue=@EvaluateValue,OrderId=" & ToSqlInteger(txtOrderID.Text) & " WHERE ID=" & CLng(IDNum)
        End If

        Dim cn As New SqlConnection(CType(Application("strConn"), String))
        Try
            Dim cmd As New SqlCommand(strSQL, cn)
            cmd.Parameters.Add(New SqlParameter("@AttribName", txtAttribName.Text))
            cmd.Parameters.Add(New SqlParameter("@AttribValue", txtAttribValue.Text))
            cmd.Parameters.Add(New SqlParameter("@EvaluateAttribName", txtEvalAttrib.Text))
            ' The parameter is typed Int so the drop-down's numeric value is stored as a number.
            ' For example, EndsWith is stored as 22.
            Dim pEvalType As New SqlParameter("@EvaluateType", SqlDbType.Int)
            pEvalType.Value = CInt(drpEvalType.SelectedItem.Value)
            cmd.Parameters.Add(pEvalType)
            cmd.Parameters.Add(New SqlParameter("@EvaluateValue", txtEvalValue.Text))
            cn.Open()
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            Server.Transfer("../Main/error.aspx?message=" & Server.UrlEncode(ex.Message))
        Finally
            ' The connection is disposed whether the command succeeded or failed.
            cn.Dispose()
        End Try

        ' Runs only after a successful save, because a failure transfers to the error page first.
        GoBack()

    End Sub

    ''' <summary>
    ''' Gives back the number parsed from the text, or "NULL". For example, "12" gives "12", while
    ''' "", "abc" or a value beyond Long give "NULL".
    ''' </summary>
    Private Shared Function ToSqlInteger(ByVal value As String) As String
        Dim number As Long
        If Long.TryParse(value, number) Then
            Return number.ToString()
        End If
        Return "NULL"
    End Function

    Private Sub butDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles butDelete.Click
        Try
            ' The ID goes through CLng, so the value put into the SQL is always a number.
            DataAccess.SQLHelper.ExecuteNonQuery(Application("strConn"), "DELETE FROM CustomAttribs WHERE ID=" & CLng(IDNum))
        Catch ex As Exception
            Server.Transfer("../Main/error.aspx?message=" & Server.UrlEncode(ex.Message))
        End Try
        GoBack()
    End Sub

    ''' <summary>
    ''' ServiceID is preferred over CustomerID. If neither is set, no redirect happens and the page
    ''' renders again.
    ''' </summary>
    Private Sub GoBack()
        If ServiceID <> "" Then
            Response.Redirect("default.aspx?ServiceID=" & ServiceID)
        ElseIf CustomerID <> "" Then
            Response.Redirect("default.aspx?CustomerID=" & CustomerID)
        End If
    End Sub

    Protected WithEvents lnkCancel As System.Web.UI.WebControls.LinkButton

    ''' <summary>
    ''' Returns to the list without saving anything.
    ''' </summary>
    Private Sub lnkCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lnkCancel.Click
        GoBack()
    End Sub

    Protected WithEvents txtOrderID As System.Web.UI.WebControls.TextBox
    Protected WithEvents CompareValidator1 As System.Web.UI.WebControls.CompareValidator
End Class
End Namespace
