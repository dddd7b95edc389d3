Namespace RalveRen
Public Class Calendar
    Inherits System.Web.UI.Page
    Protected WithEvents Calendar1 As System.Web.UI.WebControls.Calendar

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
        'Put user code to initialize the page here
    End Sub

    Private Sub Calendar1_SelectionChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Calendar1.SelectionChanged
        Dim targetField As String = Request("ctrl")
        If Not System.Text.RegularExpressions.Regex.IsMatch("" & targetField, "^(getElementById\('\w+'\)|\w+(\.\w+)*)$") Then Exit Sub
        Page.RegisterStartupScript("Close", "<script language='javascript'>window.opener.document." & targetField & ".value =""" & Calendar1.SelectedDate.ToShortDateString & """;self.close();</script>")
    End Sub

End Class
End Namespace
