Namespace RalveRen
Public Class Export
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


    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Put user code to initialize the page here
        Session("CurrentPage") = "../Customers/Export.aspx"
    End Sub

    Private Sub btnSubmit_Click(sender As Object, e As EventArgs) Handles btnSubmit.Click

        txtFirstName.Text = txtFirstName.Text.Replace("%", "")
        txtLastName.Text = txtLastName.Text.Replace("%", "")

        If txtFirstName.Text = "" And txtLastName.Text = "" Then
            lblMessage.Visible = True
            lblMessage.Text = "Must specify at least one of the First Name or Last Name."
            Exit Sub
        End If

        Page.RegisterStartupScript("pop", Utility.DisplayNewWindow("exportResults.aspx?fn=" & txtFirstName.Text & "&fnp=" & optFirst.SelectedIndex & "&ln=" & txtLastName.Text & "&lnp=" & optLast.SelectedIndex))

    End Sub
End Class
End Namespace
