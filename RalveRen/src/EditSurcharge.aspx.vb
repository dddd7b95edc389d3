Imports DataAccess

Namespace RalveRen
''' <summary>
''' Edits one row of the Surcharges table for a service. With an ID query value it loads the row,
''' and Save updates it or Delete removes it. Without an ID, Save inserts a new row. Save, Delete
''' and Cancel each end in GoBack.
''' </summary>
Public Class EditSurcharge
    Inherits System.Web.UI.Page
    Protected WithEvents txtOrderID As System.Web.UI.WebControls.TextBox

    ''' <summary>
    ''' Key of the Surcharges row, taken from the ID query value on every request. An empty value
    ''' means a new row is being added.
    ''' </summary>
    Dim IDNum As String

    Protected WithEvents txtEvalAttrib As System.Web.UI.WebControls.TextBox
    Protected WithEvents drpEvalType As System.Web.UI.WebControls.DropDownList
    Protected WithEvents txtEvalValue As System.Web.UI.WebControls.TextBox
    Protected WithEvents butSave As System.Web.UI.WebControls.Button
    Protected WithEvents butDelete As System.Web.UI.WebControls.Button
    Protected WithEvents litError As System.Web.UI.WebControls.Literal
    Protected WithEvents lnkCancel As System.Web.UI.WebControls.LinkButton
    Protected WithEvents txtSurcharge As System.Web.UI.WebControls.TextBox
    Protected WithEvents RequiredFieldValidator1 As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents CompareValidator1 As System.Web.UI.WebControls.CompareValidator
    Protected WithEvents RequiredFieldValidator2 As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents RequiredFieldValidator3 As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents drpSurchType As System.Web.UI.WebControls.DropDownList
    Protected WithEvents CompareValidator2 As System.Web.UI.WebControls.CompareValidator
    ''' <summary>
    ''' Service that owns the surcharge, taken from the query string on every request. Save and
    ''' GoBack do nothing when it is empty.
    ''' </summary>
    Public ServiceID As String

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
        Dim myDataSet As DataSet
        ' These are read on postbacks too, not only on the first load, because the click handlers
        ' run after Page_Load and depend on IDNum and ServiceID.
        IDNum = Request.QueryString("ID")

        ServiceID = Request.QueryString("ServiceID")

        If Page.IsPostBack = False Then
            'init fields  
            For Each evalType As String In [Enum].GetNames(GetType(EvaluationType))
                drpEvalType.Items.Add(New System.Web.UI.WebControls.ListItem(evalType, CStr([Enum].Parse(GetType(EvaluationType), evalType))))
            Next evalType

            ' When adding there is no row to load and nothing to delete, so the Delete button is
            ' hidden.
            If IDNum = "" Then
                butDelete.Visible = False
            Else
                ' This is a browser confirm dialog. Answering No returns false, which cancels the
                ' postback, so butDelete_Click never runs.
                butDelete.Attributes.Add("onclick", "return confirm (""Are you sure?"");")
                Try
                    ' CInt throws on a non-numeric ID, and Rows(0) throws when no row matches.
                    ' Both cases fall into the Catch and go to the error page.
                    myDataSet = SQLHelper.ExecuteDataset(CStr(Application("strConn")), "SELECT * FROM Surcharges WHERE ID=" & CInt(IDNum))
                    Dim myDataRow As DataRow = myDataSet.Tables(0).Rows(0)
                    ' The "N" format uses the current culture and two decimals, so in en-US 1234.5
                    ' shows as "1,234.50". The save handler parses this text back with CDbl in the
                    ' same culture.
                    txtSurcharge.Text = (CType(myDataRow("Surcharge"), Double)).ToString("N")
                    drpSurchType.SelectedValue = CStr(myDataRow("SurchargeType"))
                    txtEvalAttrib.Text = CStr(myDataRow("EvaluateAttribName"))
                    ' FindByValue returns Nothing when no item has the stored value, and IndexOf
                    ' then returns -1.
                    drpEvalType.SelectedIndex = drpEvalType.Items.IndexOf(drpEvalType.Items.FindByValue(CStr(myDataRow("EvaluateType"))))
                    txtEvalValue.Text = CStr(myDataRow("EvaluateValue"))
                    txtOrderID.Text = CStr(myDataRow("OrderId"))
                Catch ex As Exception
                    ' Server.Transfer ends the request by aborting the thread, so the Finally
                    ' block still runs and disposes the DataSet.
                    Server.Transfer("../Main/error.aspx?message=" & Server.UrlEncode(ex.Message))
                Finally
                    If Not myDataSet Is Nothing Then
                        myDataSet.Dispose()
                    End If
                End Try
            End If

            ' Focus is set only on the first load, not after postbacks.
            Utility.SetFocus(Me.txtSurcharge)
        End If

    End Sub

    Private Sub butSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles butSave.Click
        ' Without a service there is nothing to attach the row to and no list to return to, so the
        ' click is ignored.
        If ServiceID = "" Then
            Exit Sub
        End If
        Utility.FixApostrophe(Page)
        Dim strSQL As String

        ' The number is parsed with CDbl in the current culture and then written with the
        ' invariant culture. This puts a "." decimal point in the SQL whatever the server culture
        ' is, so "1,234.50" becomes 1234.5.
        If IDNum = "" Then
            strSQL = ("INSERT INTO Surcharges (ServiceID,Surcharge,SurchargeType,EvaluateAttribName,EvaluateType,EvaluateValue,OrderId) VALUES (" & CInt(ServiceID) & "," & CDbl(txtSurcharge.Text).ToString(System.Globalization.CultureInfo.InvariantCulture) _
                 & "," & drpSurchType.SelectedValue & ",'" & txtEvalAttrib.Text _
                 & "'," & drpEvalType.SelectedItem.Value _
                 & ",'" & txtEvalValue.Text & "'," & CInt(txtOrderID.Text) & ")")
            'ServiceID , Surcharge, SurchargeType, EvaluateAttribName, EvaluateType,EvaluateValue
        Else
            strSQL = ("UPDATE Surcharges SET Surcharge=" & CDbl(txtSurcharge.Text).ToString(System.Globalization.CultureInfo.InvariantCulture) & ",SurchargeType='" & drpSurchType.SelectedValue _
                & "',EvaluateAttribName='" & txtEvalAttrib.Text _
                & "',EvaluateType=" & drpEvalType.SelectedItem.Value _
                & ",EvaluateValue='" & txtEvalValue.Text _
                & "',OrderId=" & CInt(txtOrderID.Text) & " WHERE ID=" & CInt(IDNum))

        End If
        Try
            ' On failure Server.Transfer ends the request, so GoBack is reached only after a
            ' successful write.
            SQLHelper.ExecuteNonQuery(CStr(Application("strConn")), strSQL)
        Catch ex As Exception
            Server.Transfer("../Main/error.aspx?message=" & Server.UrlEncode(ex.Message))
        End Try

        GoBack()
    End Sub

    Private Sub butDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles butDelete.Click
        Try
            ' IDNum is non-empty here because the Delete button is hidden when adding.
            SQLHelper.ExecuteNonQuery(CStr(Application("strConn")), "DELETE FROM Surcharges WHERE ID=" & CInt(IDNum))
        Catch ex As Exception
            Server.Transfer("../Main/error.aspx?message=" & Server.UrlEncode(ex.Message))
        End Try

        GoBack()
    End Sub

    ''' <summary>
    ''' Returns to the surcharge list for the same service. When ServiceID is empty nothing happens,
    ''' and the page renders again.
    ''' </summary>
    Private Sub GoBack()
        If ServiceID = "" Then
        Else
            Response.Redirect("default.aspx?ServiceID=" & ServiceID)
        End If
    End Sub

    Private Sub lnkCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lnkCancel.Click
        GoBack()
    End Sub
End Class
End Namespace
