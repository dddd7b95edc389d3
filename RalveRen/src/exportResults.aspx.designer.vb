Option Strict On
Option Explicit On

Namespace RalveRen
Partial Public Class ExportResults
End Class
End Namespace
