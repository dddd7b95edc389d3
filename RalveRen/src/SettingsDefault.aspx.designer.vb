Namespace RalveRen
Partial Public Class SettingsDefault

End Class
End Namespace
