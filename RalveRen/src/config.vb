Imports System.xml.serialization
Imports System.Web.UI.WebControls

Namespace RalveRen
''' <summary>
''' Each member has an explicit number, so reordering the members does not change their integer
''' values.
''' </summary>
Public Enum TaskBarLocation As Integer
    None = 0
    Top = 1
    Bottom = 2
    Right = 3
    Left = 4
End Enum

Public Enum StyleType As Integer
    Classic = 0
    XP = 1
    Fringe = 2
    Corporate = 3
    RedMelretro = 4
End Enum

''' <summary>
''' The explicit numbers give each control kind a fixed integer.
''' </summary>
<Serializable()> Public Enum ControlType As Integer
    TextBox = 0
    TextArea = 1
    DropDown = 2
    CheckBox = 3
End Enum

''' <summary>
''' The constructor assigns all five fields in the order of its parameters. A default instance has
''' every string Nothing.
''' </summary>
Public Structure CustomAttrib

    Public Name As String
    Public Value As String
    Public EvalName As String
    Public EvalType As EvaluationType
    Public EvalValue As String

    Public Sub New(ByVal AttribName As String, ByVal AttribValue As String, ByVal EvalAttribName As String, ByVal CompareType As EvaluationType, ByVal CompareValue As String)
        Name = AttribName
        Value = AttribValue
        EvalName = EvalAttribName
        EvalType = CompareType
        EvalValue = CompareValue
    End Sub

End Structure
End Namespace
