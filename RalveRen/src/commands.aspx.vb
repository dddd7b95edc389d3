' Web page for administrators to connect to a named Windows service on a chosen machine, show its
' status, start or stop it, and send it custom commands. One ServiceController is kept per
' session. ConnectToServer replaces that controller when the server changes. RefreshStatus reads
' the live status and switches the buttons to match. Every action handler calls RefreshStatus
' first and acts only if the service is in the state it needs.
Imports System.ServiceProcess
Imports DataAccess.SQLHelper

Namespace RalveRen
Public Class CommandsDefault
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Kept in the session, so each operator's controller, and the server it points to, stays their own.
    ''' </summary>
    Private Property Service() As ServiceController
        Get
            Return CType(Session("ServiceController"), ServiceController)
        End Get
        Set(ByVal value As ServiceController)
            Session("ServiceController") = value
        End Set
    End Property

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

        ' Server.Transfer ends the current request, so non-administrators never reach the rest of
        ' this method.
        If Not Session("OperatorAdmin") Then
            Server.Transfer("../Main/default.aspx")
        End If
        Session("HelpPage") = ""
        Session("CurrentPage") = "../Settings/Commands.aspx"

        ' This runs only on the first load. Postbacks reuse the controller already kept in the
        ' session.
        If Not Page.IsPostBack Then
            butClearLog.Attributes.Add("onclick", "return confirm (""This will permanently clear RADIUS Log. Are you sure?"");")
            Me.txtServerName.Text = Application("RADIUSServiceComputer")
            ConnectToServer()
        End If

    End Sub

    Private Sub ButReloadConfig_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButReloadConfig.Click
        ' RefreshStatus both checks the live state and resets the buttons. A command is sent only
        ' while the service is Running, even if a stale page still shows the button enabled.
        If RefreshStatus() <> ServiceControllerStatus.Running Then Return
        Try
            ' Windows accepts custom service commands only in the range 128 to 255, which is why
            ' every code here is &H8x.
            Service.ExecuteCommand(&H82)
        Catch ex As Exception
            lblError.Text = "Error: " & ex.Message
            lblError.Visible = True
        End Try
    End Sub

    Private Sub butReloadClients_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles butReloadClients.Click
        If RefreshStatus() <> ServiceControllerStatus.Running Then Return
        Try
            Service.ExecuteCommand(&H83)
        Catch ex As Exception
            lblError.Text = "Error: " & ex.Message
            lblError.Visible = True
        End Try
    End Sub

    Private Sub butReloadDictionary_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles butReloadDictionary.Click
        If RefreshStatus() <> ServiceControllerStatus.Running Then Return
        Try
            Service.ExecuteCommand(&H85)
        Catch ex As Exception
            lblError.Text = "Error: " & ex.Message
            lblError.Visible = True
        End Try
    End Sub

    Private Sub butReloadProxy_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles butReloadProxy.Click
        If RefreshStatus() <> ServiceControllerStatus.Running Then Return
        Try
            Service.ExecuteCommand(&H84)
        Catch ex As Exception
            lblError.Text = "Error: " & ex.Message
            lblError.Visible = True
        End Try
    End Sub

    Private Sub butClearLog_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles butClearLog.Click
        If RefreshStatus() <> ServiceControllerStatus.Running Then Return
        Try
            ' If the service command throws, the ErrorLog delete is skipped, so the table is
            ' cleared only after the service accepted the command.
            Service.ExecuteCommand(&H86)
            ExecuteNonQuery(CStr(Application("strConn")), "DELETE FROM ErrorLog")
        Catch ex As Exception
            lblError.Text = "Error: " & ex.Message
            lblError.Visible = True
        End Try
    End Sub

    Private Sub butNotifications_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles butNotifications.Click
        If RefreshStatus() <> ServiceControllerStatus.Running Then Return
        Try
            Service.ExecuteCommand(&H87)
        Catch ex As Exception
            lblError.Text = "Error: " & ex.Message
            lblError.Visible = True
        End Try
    End Sub

    Private Sub butStart_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles butStart.Click
        ' Start is allowed only from Stopped. Transitional states such as StopPending return
        ' silently.
        If RefreshStatus() <> ServiceControllerStatus.Stopped Then Return
        Try
            ' The label and buttons still show the status read before this call until the next
            ' refresh.
            Service.Start()
        Catch ex As Exception
            lblError.Text = "Error: " & ex.Message
            lblError.Visible = True
        End Try
    End Sub

    Private Sub butStop_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles butStop.Click
        If RefreshStatus() <> ServiceControllerStatus.Running Then Return
        Try
            Service.Stop()
        Catch ex As Exception
            lblError.Text = "Error: " & ex.Message
            lblError.Visible = True
        End Try
    End Sub

    Private Sub butRefresh_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles butRefresh.Click
        RefreshStatus()
    End Sub

    Private Sub butChangeServer_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles butChangeServer.Click
        ConnectToServer()

    End Sub

    ''' <summary>
    ''' Used for every status other than Running, including the error value 0. Start is left
    ''' enabled, but its handler still refuses anything other than Stopped.
    ''' </summary>
    Private Sub DisableButtons()
        Me.butStart.Enabled = True
        Me.butStop.Enabled = False
        Me.ButReloadConfig.Enabled = False
        Me.butReloadClients.Enabled = False
        Me.butReloadDictionary.Enabled = False
        Me.butReloadProxy.Enabled = False
        Me.butClearLog.Enabled = False
        Me.butNotifications.Enabled = False
    End Sub

    Private Sub EnableButtons()
        Me.butStart.Enabled = False
        Me.butStop.Enabled = True
        Me.ButReloadConfig.Enabled = True
        Me.butReloadClients.Enabled = True
        Me.butReloadDictionary.Enabled = True
        Me.butReloadProxy.Enabled = True
        Me.butClearLog.Enabled = True
        Me.butNotifications.Enabled = True
    End Sub

    Private Sub ConnectToServer()
        Try
            ' The new controller is built before the old one is disposed. If the constructor
            ' throws, for example on an invalid machine name, the session keeps the previous
            ' controller and RefreshStatus reports on that one.
            Dim previous As ServiceController = Service
            Service = New ServiceController("MelretroRADIUS", Me.txtServerName.Text)
            If previous IsNot Nothing Then previous.Dispose()
        Catch ex As Exception
            lblError.Text = "Error: " & ex.Message
            lblError.Visible = True
        End Try

        RefreshStatus()

    End Sub

    ''' <summary>
    ''' Returns the service status, or 0 if any step fails, such as a missing session controller or
    ''' an unreachable machine. 0 is neither Running nor Stopped, so every caller's guard returns.
    ''' </summary>
    Private Function RefreshStatus() As ServiceControllerStatus
        Dim status As ServiceControllerStatus
        Try
            ' The text box is overwritten with the controller's machine, so after a failed server
            ' change it shows the server still in use.
            Me.txtServerName.Text = Service.MachineName
            ' Status is cached by ServiceController, so Refresh is needed to read the current
            ' state.
            Service.Refresh()
            status = Service.Status
            lblStatus.Text = status.ToString
        Catch ex As Exception
            status = 0
            lblStatus.Text = "Error!"
            lblError.Text = "Error: " & ex.Message
            lblError.Visible = True
        End Try
        ' Only Running enables the command buttons. Every other status, including 0, turns the
        ' label red and disables them.
        Select Case status
            Case ServiceControllerStatus.Running
                Me.lblStatus.ForeColor = Drawing.Color.Green
                EnableButtons()
            Case Else
                Me.lblStatus.ForeColor = Drawing.Color.Red
                DisableButtons()
        End Select
        Return status
    End Function

    Private Sub butViewLog_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles butViewLog.Click
        Server.Transfer("viewlog.aspx")
    End Sub
End Class
End Namespace
