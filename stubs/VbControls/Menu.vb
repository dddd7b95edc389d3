' Stand-in for the menu control skmMenu.Menu of the older version's frames.
' Only the members that the older version's pages call; it renders nothing.
' No page that this version serves uses it.
Namespace skmMenu
    Public Class Menu
        Inherits System.Web.UI.WebControls.WebControl

        Public ReadOnly Property UserRoles As New System.Collections.Specialized.StringCollection
        Public Property DataSource As String
    End Class
End Namespace
