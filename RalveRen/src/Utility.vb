Imports System.Web.UI
Imports System.Web.UI.WebControls

Namespace RalveRen
    Public Module Utility
        ''' <summary>
        ''' Hands the control to its page's SetFocus, so the control must already belong to a page.
        ''' </summary>
        Public Sub SetFocus(ByVal ctrl As Control)
            ctrl.Page.SetFocus(ctrl)
        End Sub

        ' The older pages build SQL from their text boxes: double the apostrophes in them.
        Public Sub FixApostrophe(ByVal ctrl As Control)
            ' Walks the control tree depth first, so text boxes nested in panels or other
            ' containers are changed too.
            For Each child As Control In ctrl.Controls
                If TypeOf child Is TextBox Then
                    CType(child, TextBox).Text = CType(child, TextBox).Text.Replace("'", "''")
                End If
                FixApostrophe(child)
            Next
        End Sub

        ''' <summary>
        ''' The URL is placed as given between single quotes inside the script.
        ''' </summary>
        Public Function DisplayNewWindow(ByVal URL As String) As String
            Return "<script language='javascript'>window.open('" & URL & "');</script>"
        End Function
    End Module
End Namespace
