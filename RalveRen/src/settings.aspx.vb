Imports MelretroLib.Utility
Imports DataAccess
Namespace RalveRen
''' <summary>
''' Server settings form for operator administrators. On first load it copies the first row of the
''' Settings table into the controls. The Apply button writes every control back into that table and
''' refreshes three Application values that mirror it.
''' </summary>
Public Class settings
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' ASP.NET binds each protected WithEvents field to the control with the same ID in the page
    ''' markup, so renaming a field means renaming its markup control too.
    ''' </summary>
    Protected WithEvents txtAuth_Port As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtAcc_Port As System.Web.UI.WebControls.TextBox
    Protected WithEvents chkEnableProxy As System.Web.UI.WebControls.CheckBox
    Protected WithEvents chkEnableVoIP As System.Web.UI.WebControls.CheckBox
    Protected WithEvents RequiredFieldValidator1 As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents RequiredFieldValidator2 As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents RangeValidator1 As System.Web.UI.WebControls.RangeValidator
    Protected WithEvents RangeValidator2 As System.Web.UI.WebControls.RangeValidator
    Protected WithEvents butApply As System.Web.UI.WebControls.Button
    Protected WithEvents chkPAP As System.Web.UI.WebControls.CheckBox
    Protected WithEvents chkCHAP As System.Web.UI.WebControls.CheckBox
    Protected WithEvents chkMSCHAP As System.Web.UI.WebControls.CheckBox
    Protected WithEvents chkMSCHAP2 As System.Web.UI.WebControls.CheckBox
    Protected WithEvents chkEAP_MD5 As System.Web.UI.WebControls.CheckBox
    Protected WithEvents chkEAP_TLS As System.Web.UI.WebControls.CheckBox
    Protected WithEvents chkMPPE As System.Web.UI.WebControls.CheckBox
    Protected WithEvents chkMPPE40 As System.Web.UI.WebControls.CheckBox
    Protected WithEvents chkMPPE128 As System.Web.UI.WebControls.CheckBox
    Protected WithEvents drpMPPEPolicy As System.Web.UI.WebControls.DropDownList
    Protected WithEvents chkCustomAttribs As System.Web.UI.WebControls.CheckBox
    Protected WithEvents chkBySeconds As System.Web.UI.WebControls.CheckBox
    Protected WithEvents drpLogMode As System.Web.UI.WebControls.DropDownList
    Protected WithEvents txtMachineName As System.Web.UI.WebControls.TextBox
    Protected WithEvents Requiredfieldvalidator3 As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents chkSecurity As System.Web.UI.WebControls.CheckBox
    Protected WithEvents lblSaved As System.Web.UI.WebControls.Label
    Protected WithEvents chkLogInDB As System.Web.UI.WebControls.CheckBox
    Protected WithEvents butReload As System.Web.UI.WebControls.Button
    Protected WithEvents txtSMTP As System.Web.UI.WebControls.TextBox
    Protected WithEvents chkEnableNotif As System.Web.UI.WebControls.CheckBox
    Protected WithEvents txtNotifStartTime As System.Web.UI.WebControls.TextBox
    Protected WithEvents RegularExpressionValidator1 As System.Web.UI.WebControls.RegularExpressionValidator
    Protected WithEvents txtNotifDaysBefor As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtNotifBalance As System.Web.UI.WebControls.TextBox
    Protected WithEvents CompareValidator1 As System.Web.UI.WebControls.CompareValidator
    Protected WithEvents chkEAP_MSCHAP_V2 As System.Web.UI.WebControls.CheckBox
    Protected WithEvents RegularExpressionValidator2 As System.Web.UI.WebControls.RegularExpressionValidator
    Protected WithEvents txtServerIP As System.Web.UI.WebControls.TextBox
    Protected WithEvents chkPacketLog As System.Web.UI.WebControls.CheckBox
    Protected WithEvents txtAcctInterimInterval As System.Web.UI.WebControls.TextBox
    Protected WithEvents Rangevalidator3 As System.Web.UI.WebControls.RangeValidator
    Protected WithEvents txtQ931 As System.Web.UI.WebControls.TextBox
    Protected WithEvents RegularExpressionValidator3 As System.Web.UI.WebControls.RegularExpressionValidator

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Protected WithEvents chkVoIPPassword As System.Web.UI.WebControls.CheckBox
    Protected WithEvents drpCallOrigin As System.Web.UI.WebControls.DropDownList
    Protected WithEvents chkDisconnectMessage As System.Web.UI.WebControls.CheckBox
    Protected WithEvents drpCallType As System.Web.UI.WebControls.DropDownList
    Protected WithEvents CompareValidator2 As System.Web.UI.WebControls.CompareValidator

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    ''' <summary>
    ''' InitializeComponent has an empty body, so this handler does nothing beyond that call.
    ''' </summary>
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' This check runs on every request, postbacks included. A missing session value converts
        ' to zero, so Not gives True and the user is sent away too. Server.Transfer ends this
        ' request, so nothing below runs for a non-admin.
        If Not Session("OperatorAdmin") Then
            Server.Transfer("../AccessDenied.aspx")
        End If
        ' Both session values are rewritten on each request, postbacks included, so they name this
        ' page once it has been visited.
        Session("HelpPage") = "reference/config.aspx"
        Session("CurrentPage") = "../Server/settings.aspx"
        ' Loading only on the first request matters because Load runs before butApply_Click.
        ' Refilling the controls on a postback would replace the user's edits with the stored
        ' values before they could be saved.
        If Page.IsPostBack = False Then
            Dim rs As DataSet
            Try
                ' Only the first row is read. The UPDATE in butApply_Click has no WHERE clause, so
                ' it writes the same values to every row.
                rs = SQLHelper.ExecuteDataset(CType(Application("strConn"), String), "SELECT top 1 * FROM Settings")

                ' With an empty table the controls keep their markup defaults, and the Finally
                ' block still runs and disposes rs.
                If rs.Tables(0).Rows.Count = 0 Then Exit Sub
                With rs.Tables(0).Rows(0)
                    ' Each Object column value is converted implicitly to the control's String or
                    ' Boolean type. A DBNull value cannot convert and throws, which lands in the
                    ' Catch below and shows the error page.
                    txtServerIP.Text = .Item("ServerIP")
                    txtAuth_Port.Text = .Item("Auth_Port")
                    txtAcc_Port.Text = .Item("Acc_Port")
                    txtMachineName.Text = .Item("Machine_Name")
                    txtSMTP.Text = .Item("SMTP_Server")
                    chkEnableProxy.Checked = .Item("Enable_Proxy")
                    chkPacketLog.Checked = .Item("Packet_Log")
                    chkDisconnectMessage.Checked = .Item("Enable_Disconnect_Message")
                    chkEnableVoIP.Checked = .Item("Enable_VoIP")
                    chkVoIPPassword.Checked = .Item("VoIP_Check_Password")
                    txtQ931.Text = .Item("VoIP_Disconnect_Causes_Charged")
                    ' Setting SelectedValue to a value the list lacks throws, so a stored call
                    ' origin or call type outside the markup's items also leads to the error page.
                    drpCallOrigin.SelectedValue = .Item("VoIP_Call_Origin")
                    drpCallType.SelectedValue = .Item("VoIP_Call_Type")
                    chkSecurity.Checked = .Item("Security_Required")
                    chkBySeconds.Checked = .Item("By_Seconds")
                    chkCustomAttribs.Checked = .Item("Load_Custom_Attributes")
                    ' Unlike SelectedValue above, an unknown Log_Mode does not throw. FindByValue
                    ' returns Nothing, IndexOf then gives -1, and a SelectedIndex of -1 clears the
                    ' selection.
                    drpLogMode.SelectedIndex = drpLogMode.Items.IndexOf(drpLogMode.Items.FindByValue(.Item("Log_Mode")))
                    chkLogInDB.Checked = .Item("Log_Errors_In_DB")
                    chkPAP.Checked = .Item("Allow_PAP")
                    chkCHAP.Checked = .Item("Allow_CHAP")
                    chkMSCHAP.Checked = .Item("Allow_MSCHAP")
                    chkMSCHAP2.Checked = .Item("Allow_MSCHAP2")
                    chkEAP_MD5.Checked = .Item("Allow_EAP_MD5")
                    chkEAP_TLS.Checked = .Item("Allow_EAP_TLS")
                    chkEAP_MSCHAP_V2.Checked = .Item("Allow_EAP_MSCHAP_V2")
                    chkMPPE.Checked = .Item("Enable_MPPE")
                    drpMPPEPolicy.SelectedIndex = drpMPPEPolicy.Items.IndexOf(drpMPPEPolicy.Items.FindByValue(.Item("MPPE_Policy")))
                    chkMPPE40.Checked = .Item("MPPE_40")
                    chkMPPE128.Checked = .Item("MPPE_128")

                    chkEnableNotif.Checked = .Item("Enable_Notifications")
                    txtNotifStartTime.Text = .Item("Notif_Start_Time")
                    txtNotifDaysBefor.Text = .Item("Notif_Days_Befor")
                    ' The value passes through Single and is then turned into text in the current
                    ' culture's number format.
                    txtNotifBalance.Text = CSng(.Item("Notif_Credit_Lessthan"))
                    ' CInt rounds to the nearest integer and sends halves to the even neighbour,
                    ' so a stored 2.5 shows as 2 and 3.5 as 4.
                    txtAcctInterimInterval.Text = CInt(.Item("Acct_Interim_Interval"))
                End With
            Catch ex As Exception
                ' The exception text is URL-encoded so that characters such as & or spaces survive
                ' as a single query-string value for the error page.
                Server.Transfer("../Main/error.aspx?message=" & Server.UrlEncode(ex.Message))
            Finally
                ' rs stays Nothing when ExecuteDataset itself throws, hence the check before
                ' Dispose.
                If Not rs Is Nothing Then rs.Dispose()
            End Try
        End If
    End Sub

    ''' <summary>
    ''' This runs after Page_Load on the postback, so the controls already hold the user's posted
    ''' values rather than the database's.
    ''' </summary>
    Private Sub butApply_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles butApply.Click
        ' The start time is required only when notifications are enabled. The alert script is
        ' registered under the key "Alert", and returning here leaves both the database and
        ' Application state untouched.
        If chkEnableNotif.Checked = True And txtNotifStartTime.Text = "" Then
            Page.RegisterStartupScript("Alert", "<script>alert(""Please enter Notification start time."");</script>")
            Exit Sub
        End If

        ' This is called on the whole page before any control text is read, so the query below is
        ' built from whatever this call leaves in the controls.
        FixApostrophe(Page)
        ' Text boxes and the two VoIP drop-downs go in single-quoted. Log_Mode and MPPE_Policy go
        ' in unquoted, so their item values are placed into the statement as bare literals.
        Dim strQry As String
        ' For checkboxes, CType(True, Integer) is -1 in VB and the * 1 leaves it unchanged, so
        ' checked stores -1 and unchecked stores 0; Page_Load turns any nonzero value back into a
        ' checked box. Val reads the leading number and ignores the rest: "12.5" gives 12.5, "3
        ' days" gives 3, and "" gives 0. The invariant culture keeps a period as the decimal
        ' separator. With no WHERE clause, every Settings row is updated.
        strQry = "UPDATE Settings SET " & _
            "Auth_Port='" & txtAuth_Port.Text & "'," & _
            "Acc_Port='" & txtAcc_Port.Text & "'," & _
            "ServerIP='" & txtServerIP.Text & "'," & _
            "Machine_Name='" & txtMachineName.Text & "'," & _
            "SMTP_Server='" & txtSMTP.Text & "'," & _
            "Enable_Proxy=" & CType(chkEnableProxy.Checked, Integer) * 1 & "," & _
            "Packet_Log=" & CType(chkPacketLog.Checked, Integer) * 1 & "," & _
            "Enable_Disconnect_Message=" & CType(chkDisconnectMessage.Checked, Integer) * 1 & "," & _
            "Enable_VoIP=" & CType(chkEnableVoIP.Checked, Integer) * 1 & "," & _
            "VoIP_Check_Password=" & CType(chkVoIPPassword.Checked, Integer) * 1 & "," & _
            "VoIP_Disconnect_Causes_Charged='" & txtQ931.Text & "'," & _
            "VoIP_Call_Origin='" & drpCallOrigin.SelectedValue & "'," & _
            "VoIP_Call_Type='" & drpCallType.SelectedValue & "'," & _
            "Security_Required=" & CType(chkSecurity.Checked, Integer) * 1 & "," & _
            "By_Seconds=" & CType(chkBySeconds.Checked, Integer) * 1 & "," & _
            "Load_Custom_Attributes=" & CType(chkCustomAttribs.Checked, Integer) * 1 & "," & _
            "Log_Mode=" & drpLogMode.SelectedItem.Value & "," & _
            "Log_Errors_In_DB=" & CType(chkLogInDB.Checked, Integer) * 1 & "," & _
            "Allow_PAP=" & CType(chkPAP.Checked, Integer) * 1 & "," & _
            "Allow_CHAP=" & CType(chkCHAP.Checked, Integer) * 1 & "," & _
            "Allow_MSCHAP=" & CType(chkMSCHAP.Checked, Integer) * 1 & "," & _
            "Allow_MSCHAP2=" & CType(chkMSCHAP2.Checked, Integer) * 1 & "," & _
            "Allow_EAP_MD5=" & CType(chkEAP_MD5.Checked, Integer) * 1 & "," & _
            "Allow_EAP_TLS=" & CType(chkEAP_TLS.Checked, Integer) * 1 & "," & _
            "Allow_EAP_MSCHAP_V2=" & CType(chkEAP_MSCHAP_V2.Checked, Integer) * 1 & "," & _
            "Enable_MPPE=" & CType(chkMPPE.Checked, Integer) * 1 & "," & _
            "MPPE_Policy=" & drpMPPEPolicy.SelectedItem.Value & "," & _
            "MPPE_40=" & CType(chkMPPE40.Checked, Integer) * 1 & "," & _
            "MPPE_128=" & CType(chkMPPE128.Checked, Integer) * 1 & "," & _
            "Enable_Notifications=" & CType(chkEnableNotif.Checked, Integer) * 1 & "," & _
            "Notif_Start_Time='" & txtNotifStartTime.Text & "'," & _
            "Notif_Days_Befor=" & Val(txtNotifDaysBefor.Text).ToString(Globalization.CultureInfo.InvariantCulture) & "," & _
            "Notif_Credit_Lessthan=" & Val(txtNotifBalance.Text).ToString(Globalization.CultureInfo.InvariantCulture) & "," & _
            "Acct_Interim_Interval='" & txtAcctInterimInterval.Text & "'"
        ' The three Application values and the saved label are updated only after ExecuteNonQuery
        ' returns without an exception. A failed save therefore leaves the Application values as
        ' they were. On success they are set from the controls, not reread from the database, so
        ' they match the row just written.
        Try
            SQLHelper.ExecuteNonQuery(CType(Application("strConn"), String), strQry)
            Application.Item("RADIUSServiceComputer") = txtMachineName.Text
            Application("EnableVoIP") = chkEnableVoIP.Checked
            Application("SecurityInfoRequired") = chkSecurity.Checked
            lblSaved.Visible = True
        Catch ex As Exception
            Server.Transfer("../Main/error.aspx?message=" & Server.UrlEncode(ex.Message))
        End Try
    End Sub

    ''' <summary>
    ''' This moves to commands.aspx in the same folder without running the save, so edits on this
    ''' form that were not applied are not written by this button.
    ''' </summary>
    Private Sub butReload_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles butReload.Click
        Server.Transfer("commands.aspx")
    End Sub
End Class
End Namespace
