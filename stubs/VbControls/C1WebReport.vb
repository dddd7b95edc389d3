' Stand-in for the commercial report viewer C1.Web.C1WebReport.C1WebReport.
' Only the members that the older version's report pages call; it renders nothing.
' No page that this version serves uses it.
Namespace C1.Web.C1WebReport
    Public Class C1WebReport
        Inherits System.Web.UI.WebControls.WebControl

        Public Property CurrentPage As Integer
        Public Property Cache As Object
        Public Property ReportSource As Object
        Public Property Report As Object

        Public Sub ShowPDF()
        End Sub
    End Class
End Namespace
