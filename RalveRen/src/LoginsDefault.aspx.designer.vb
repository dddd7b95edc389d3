Option Strict On
Option Explicit On

Namespace RalveRen
Partial Public Class LoginsDefault

    '''<summary>
    '''dlstLogins control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents dlstLogins As Global.System.Web.UI.WebControls.DataList

    '''<summary>
    '''butAdd control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents butAdd As Global.System.Web.UI.WebControls.Button
End Class
End Namespace
