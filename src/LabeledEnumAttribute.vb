''' <summary>
''' The label of an enum member.
''' </summary>
<AttributeUsage(AttributeTargets.Field)>
Public Class LabeledEnumAttribute
    Inherits Attribute

    Public ReadOnly Property Label As String

    Public Sub New(label As String)
        Me.Label = label
    End Sub

    Public Shared Function GetLabel(value As System.Enum) As String
        ' The field is found by the member's name. A value that names no member gives a number
        ' string here, and GetField then returns Nothing.
        Dim field = value.GetType().GetField(value.ToString())
        ' A member without the attribute makes GetCustomAttribute return Nothing, so reading Label
        ' throws NullReferenceException.
        Return CType(GetCustomAttribute(field, GetType(LabeledEnumAttribute)), LabeledEnumAttribute).Label
    End Function
End Class
