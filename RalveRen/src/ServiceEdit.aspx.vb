Namespace RalveRen
Public Class ServiceEdit
    Inherits System.Web.UI.Page

    Protected WithEvents butSave As System.Web.UI.WebControls.Button
    Protected WithEvents litMessage As System.Web.UI.WebControls.Literal
    Protected WithEvents txtName As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtSignUpFee As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtMonthlyFee As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtMinuteFee As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtKByteFee As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtDuration As System.Web.UI.WebControls.TextBox
    Protected WithEvents drpDurationType As System.Web.UI.WebControls.DropDownList
    Protected WithEvents RadioCredit As System.Web.UI.WebControls.RadioButton
    Protected WithEvents RadioDebit As System.Web.UI.WebControls.RadioButton
    Protected WithEvents txtBillingDay As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtMaxConnections As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtMaxLogin As System.Web.UI.WebControls.TextBox
    Protected WithEvents chkDisable As System.Web.UI.WebControls.CheckBox
    Protected WithEvents drpEAPType As System.Web.UI.WebControls.DropDownList
    Protected WithEvents butAttribs As System.Web.UI.WebControls.Button
    Protected WithEvents txtMinTime As System.Web.UI.WebControls.TextBox
    Protected WithEvents lnkVoIPPrices As System.Web.UI.WebControls.HyperLink
    Protected WithEvents txtStartTime As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtEndTime As System.Web.UI.WebControls.TextBox
    Protected WithEvents pnlSecondary As System.Web.UI.WebControls.Panel
    Protected WithEvents txtMinuteFee2 As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtMinTime2 As System.Web.UI.WebControls.TextBox
    Protected WithEvents RequiredFieldValidator1 As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents RegularExpressionValidator1 As System.Web.UI.WebControls.RegularExpressionValidator
    Protected WithEvents RegularExpressionValidator2 As System.Web.UI.WebControls.RegularExpressionValidator
    Protected WithEvents btnSurcharges As System.Web.UI.WebControls.Button
    Protected WithEvents chkSurcharges As System.Web.UI.WebControls.CheckBox
    Protected WithEvents txtMaintenanceFee As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtFirstCallFee As System.Web.UI.WebControls.TextBox
    Protected WithEvents CompareValidator1 As System.Web.UI.WebControls.CompareValidator
    Protected WithEvents CompareValidator2 As System.Web.UI.WebControls.CompareValidator
    Protected WithEvents CompareValidator3 As System.Web.UI.WebControls.CompareValidator
    Protected WithEvents CompareValidator4 As System.Web.UI.WebControls.CompareValidator
    Protected WithEvents CompareValidator5 As System.Web.UI.WebControls.CompareValidator
    Protected WithEvents CompareValidator6 As System.Web.UI.WebControls.CompareValidator
    Protected WithEvents CompareValidator7 As System.Web.UI.WebControls.CompareValidator
    Protected WithEvents CompareValidator8 As System.Web.UI.WebControls.CompareValidator
    Protected WithEvents CompareValidator9 As System.Web.UI.WebControls.CompareValidator
    Protected WithEvents CompareValidator10 As System.Web.UI.WebControls.CompareValidator
    Protected WithEvents CompareValidator11 As System.Web.UI.WebControls.CompareValidator
    Protected WithEvents CompareValidator12 As System.Web.UI.WebControls.CompareValidator
    Protected WithEvents CompareValidator13 As System.Web.UI.WebControls.CompareValidator
    Protected WithEvents txtConnectionFee As System.Web.UI.WebControls.TextBox
    Protected WithEvents Comparevalidator14 As System.Web.UI.WebControls.CompareValidator
    Protected WithEvents txtMaintenanceDays As System.Web.UI.WebControls.TextBox
    Protected WithEvents CompareValidator15 As System.Web.UI.WebControls.CompareValidator
    Protected WithEvents chkActivateOnFirstLogin As System.Web.UI.WebControls.CheckBox
    Protected WithEvents butDelete As System.Web.UI.WebControls.Button

    ''' <summary>
    ''' Normalized ID from the query string, set on every request; empty means a new service is
    ''' being created, and any other value is a whole number as text.
    ''' </summary>
    Dim IDNum As String

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        IDNum = Request.QueryString("ID")

        Dim idValue As Long
        ' A present ID is forced to a whole number before it is built into SQL and URLs: "42"
        ' stays "42", "007" becomes "7", and "12abc" fails TryParse and becomes "0".
        If IDNum <> "" Then
            If Not Long.TryParse(IDNum, idValue) Then idValue = 0
            IDNum = CStr(idValue)
        End If

        'Set the current page in order to return here in case of auto-aborts
        Session("CurrentPage") = "../Services/edit.aspx?ID=" & IDNum

        ' Controls are filled from the database only on the first request; on postbacks their
        ' posted values are kept, and butSave_Click reads them.
        If Page.IsPostBack = False Then

            ' With VoIP enabled in application state, the single minute fee box and the secondary
            ' panel are hidden and the VoIP prices link is shown instead.
            If Application("EnableVoIP") Then
                Me.lnkVoIPPrices.Visible = True
                Me.txtMinuteFee.Visible = False 'hide for VoIP service creation
                Me.pnlSecondary.Visible = False
            End If

            ' No ID means create mode: there is no row yet to delete or to hang custom attributes
            ' on, so those buttons are unavailable.
            If IDNum = "" Then
                butDelete.Visible = False
                butAttribs.Enabled = False
            Else
                Me.lnkVoIPPrices.NavigateUrl = "../VoIPPrices/default.aspx?ID=" & IDNum

                ' The client handlers open the attribute and surcharge pages in pop-up windows and
                ' return false, so clicking these buttons never posts this page back.
                butAttribs.Attributes.Add("onclick", "window.open('../Attribs/default.aspx?ServiceID=" & IDNum & "','CustomAttributes','width=600,height=500,left=100,top=100');return false")
                btnSurcharges.Attributes.Add("onclick", "window.open('../Surcharges/default.aspx?ServiceID=" & IDNum & "','Surcharges','width=600,height=500,left=100,top=100');return false")
                ' If the user cancels the confirm box, the click returns false and no postback
                ' reaches butDelete_Click.
                butDelete.Attributes.Add("onclick", "return confirm (""Are you sure?"");")

                Dim myDataset As DataSet
                Try
                    ' The CompanyID filter uses the company the main page stored in session, so an
                    ' ID from another company returns no rows; Rows(0) then throws and the Catch
                    ' sends the user to the error page.
                    myDataset = DataAccess.SQLHelper.ExecuteDataset(Application("strConn"), "SELECT * FROM Services WHERE ID=" & IDNum & " AND CompanyID=" & Session("OperatorCompany"))
                    With myDataset.Tables(0).Rows(0)
                        txtName.Text = .Item("Name")
                        ' Fees pass through Single before display, so a stored 10.50 shows as 10.5
                        ' in the current culture's number format.
                        txtSignUpFee.Text = CSng(.Item("SignUpFee"))
                        txtMonthlyFee.Text = CSng(.Item("MonthlyFee"))
                        txtDuration.Text = .Item("Duration")
                        ' Setting SelectedValue to a value the list does not hold throws when the
                        ' list has items, which also ends on the error page.
                        drpDurationType.SelectedValue = .Item("DurationType")
                        chkActivateOnFirstLogin.Checked = .Item("Activate_On_First_Login")
                        txtBillingDay.Text = .Item("BillingDay")
                        txtMaxConnections.Text = .Item("MaxConn")

                        txtMaxLogin.Text = .Item("MaxLogin")

                        chkDisable.Checked = .Item("Disable")
                        ' Unlike the line above, an unknown EAPType does not throw: FindByValue
                        ' returns Nothing, IndexOf gives -1, and SelectedIndex -1 clears the
                        ' selection.
                        drpEAPType.SelectedIndex = drpEAPType.Items.IndexOf(drpEAPType.Items.FindByValue(.Item("EAPType")))

                        ' BillingModel 0 selects credit and any other value debit, matching the 0
                        ' and 1 that butSave_Click writes.
                        If .Item("BillingModel") = 0 Then
                            RadioCredit.Checked = True
                        Else
                            RadioDebit.Checked = True
                        End If

                        txtStartTime.Text = .Item("StartTime")
                        txtEndTime.Text = .Item("EndTime")

                        txtMinuteFee.Text = CSng(.Item("MinuteFee"))
                        txtMinTime.Text = .Item("MinTime")

                        txtKByteFee.Text = CSng(.Item("KByteFee"))

                        txtMinuteFee2.Text = CSng(.Item("MinuteFee2"))
                        txtMinTime2.Text = .Item("MinTime2")

                        chkSurcharges.Checked = .Item("EnableSurcharges")

                        txtFirstCallFee.Text = CSng(.Item("FirstCallFee"))

                        txtConnectionFee.Text = CSng(.Item("ConnectionFee"))
                        txtMaintenanceFee.Text = CSng(.Item("MaintenanceFee"))
                        txtMaintenanceDays.Text = CSng(.Item("MaintenanceDays"))
                    End With
                Catch ex As Exception
                    Server.Transfer("../Main/error.aspx?message=" & Server.UrlEncode(ex.Message))
                Finally
                    ' myDataset is still Nothing when ExecuteDataset itself threw, hence the check
                    ' before Dispose.
                    If Not myDataset Is Nothing Then
                        myDataset.Dispose()
                    End If
                End Try

            End If

            ' Runs on every first load, in both create and edit mode.
            Utility.SetFocus(Me.txtName)

        End If

    End Sub

    ''' <summary>
    ''' Builds one INSERT or UPDATE from the posted controls depending on IDNum, runs it, then
    ''' transfers to default.aspx in the same folder.
    ''' </summary>
    Private Sub butSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles butSave.Click

        ' Doubles apostrophes in every text box of the page, including those inside panels, before
        ' any SQL is built, so a name like O'Neil is stored as typed; calling it a second time
        ' would double them again.
        Utility.FixApostrophe(Me.Page)

        ' 0 for credit and 1 for debit; Page_Load maps 0 back to credit and everything else to
        ' debit.
        Dim Model As Short
        If RadioCredit.Checked = True Then
            Model = 0 'credit
        Else
            Model = 1 'debit
        End If

        Dim SQL As String
        If IDNum = "" Then
            ' Numeric boxes go through Val, which reads the leading number and ignores the rest:
            ' Val("12.5abc") gives 12.5 and an empty box gives 0. CInt on a Boolean gives -1 for
            ' True and 0 for False, so checked boxes are stored as -1. Only Name, DurationType,
            ' StartTime and EndTime are quoted as text.
            SQL = "INSERT INTO Services (Name,SignupFee,MonthlyFee,Duration,DurationType,Activate_On_First_Login,BillingDay,MaxConn,MaxLogin,Disable,BillingModel,CompanyID,EAPType,StartTime,EndTime,MinuteFee,MinTime,KByteFee,MinuteFee2,MinTime2,EnableSurcharges,FirstCallFee,ConnectionFee,MaintenanceFee,MaintenanceDays) VALUES ('" & _
            txtName.Text & "'," & _
            Val(txtSignUpFee.Text) & "," & _
            Val(txtMonthlyFee.Text) & "," & _
            Val(txtDuration.Text) & ",'" & _
            drpDurationType.SelectedValue & "'," & _
            CInt(chkActivateOnFirstLogin.Checked) & "," & _
            Val(txtBillingDay.Text) & "," & _
            Val(txtMaxConnections.Text) & "," & _
            Val(txtMaxLogin.Text) & "," & _
            CInt(chkDisable.Checked) & "," & _
            Model & "," & _
            Session("OperatorCompany") & "," & _
            Me.drpEAPType.SelectedItem.Value & ",'" & _
            Me.txtStartTime.Text & "','" & _
            Me.txtEndTime.Text & "'," & _
            Val(Me.txtMinuteFee.Text) & "," & _
            Val(Me.txtMinTime.Text) & "," & _
            Val(Me.txtKByteFee.Text) & "," & _
            Val(Me.txtMinuteFee2.Text) & "," & _
            Val(Me.txtMinTime2.Text) & "," & _
            CInt(Me.chkSurcharges.Checked) & "," & _
            Val(Me.txtFirstCallFee.Text) & "," & _
            Val(Me.txtConnectionFee.Text) & "," & _
            Val(Me.txtMaintenanceFee.Text) & "," & _
            Val(Me.txtMaintenanceDays.Text) & _
            ")"
        Else
            ' The update is limited to the operator's company as well as the ID, so an ID of
            ' another company changes no row; the row count is not checked and the page still
            ' moves on to default.aspx.
            SQL = "UPDATE Services SET Name='" & txtName.Text & "'," & _
 "SignupFee=" & Val(txtSignUpFee.Text) & "," & _
 "MonthlyFee=" & Val(txtMonthlyFee.Text) & "," & _
 "Duration=" & Val(txtDuration.Text) & "," & _
 "DurationType='" & drpDurationType.SelectedValue & "'," & _
 "Activate_On_First_Login=" & CInt(chkActivateOnFirstLogin.Checked) & "," & _
 "BillingDay=" & Val(txtBillingDay.Text) & "," & _
 "MaxConn=" & Val(txtMaxConnections.Text) & "," & _
 "MaxLogin=" & Val(txtMaxLogin.Text) & "," & _
 "Disable=" & CInt(chkDisable.Checked) & "," & _
 "BillingModel=" & Model & "," & _
 "CompanyID=" & Session("OperatorCompany") & "," & _
 "EAPType=" & Me.drpEAPType.SelectedItem.Value & "," & _
 "StartTime='" & Me.txtStartTime.Text & "'," & _
 "EndTime='" & Me.txtEndTime.Text & "'," & _
 "MinuteFee=" & Val(Me.txtMinuteFee.Text) & "," & _
 "MinTime=" & Val(Me.txtMinTime.Text) & "," & _
 "KByteFee=" & Val(Me.txtKByteFee.Text) & "," & _
 "MinuteFee2=" & Val(Me.txtMinuteFee2.Text) & "," & _
 "MinTime2=" & Val(Me.txtMinTime2.Text) & "," & _
 "EnableSurcharges=" & CInt(Me.chkSurcharges.Checked) & "," & _
 "FirstCallFee=" & Val(Me.txtFirstCallFee.Text) & "," & _
 "ConnectionFee=" & Val(Me.txtConnectionFee.Text) & "," & _
 "MaintenanceFee=" & Val(Me.txtMaintenanceFee.Text) & "," & _
 "MaintenanceDays=" & Val(Me.txtMaintenanceDays.Text) & _
 " WHERE ID=" & IDNum & " AND CompanyID=" & Session("OperatorCompany")
        End If
        Try
            DataAccess.SQLHelper.ExecuteNonQuery(Application("strConn"), SQL)
        Catch ex As Exception
            ' Server.Transfer ends the current request, so on a failure the transfer to
            ' default.aspx below is not reached.
            Server.Transfer("../Main/error.aspx?message=" & Server.UrlEncode(ex.Message))
        End Try

        Server.Transfer("default.aspx")

    End Sub

    ''' <summary>
    ''' Refuses to delete a service that any customer still refers to; otherwise deletes the service
    ''' row and then its custom attributes.
    ''' </summary>
    Private Sub butDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles butDelete.Click

        Dim Count As Long
        Try
            ' The count is over all Customers rows with this ServiceID, without a company filter.
            Count = DataAccess.SQLHelper.ExecuteScalar(Application("strConn"), "SELECT COUNT(ID) FROM Customers WHERE ServiceID=" & IDNum)
        Catch ex As Exception
            Server.Transfer("../Main/error.aspx?message=" & Server.UrlEncode(ex.Message))
        End Try

        ' With linked customers the message is shown on the re-rendered page and nothing is
        ' deleted.
        If Count > 0 Then
            litMessage.Text = "You are not allowed to delete this Service because there are customers linked to it."
            Exit Sub
        End If

        Dim SQL As String = "DELETE FROM Services WHERE ID=" & IDNum & " AND CompanyID=" & Session("OperatorCompany")
        ' The NOT IN clause makes the attribute delete depend on the first statement: if the
        ' service row still exists, for instance because its CompanyID differed, no attributes are
        ' removed.
        Dim SQL2 As String = "DELETE FROM CustomAttribs WHERE ServiceID=" & IDNum & " AND ServiceID NOT IN (SELECT ID FROM Services)"

        ' The two statements run in order on separate connections, so SQL2 sees the result of SQL;
        ' if SQL2 fails, the service row is already gone and the user lands on the error page.
        Try
            DataAccess.SQLHelper.ExecuteNonQuery(Application("strConn"), SQL)
            DataAccess.SQLHelper.ExecuteNonQuery(Application("strConn"), SQL2)
        Catch ex As Exception
            Server.Transfer("../Main/error.aspx?message=" & Server.UrlEncode(ex.Message))
        End Try

        Server.Transfer("default.aspx")

    End Sub

End Class
End Namespace
