Namespace RalveRen
Public Class SettingsDefault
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


    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Server.Transfer ends this request, so non-admins never reach the session writes below
        ' and see the main page instead.
        If Not Session("OperatorAdmin") Then
            Server.Transfer("../Main/default.aspx")
        End If
        Session("HelpPage") = ""
        Session("CurrentPage") = "../Settings/default.aspx"
    End Sub

End Class
End Namespace
