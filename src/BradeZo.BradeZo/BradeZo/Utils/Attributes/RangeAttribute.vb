' Attribute holding a minimum and maximum bound for one property, allowed once per property,
' storing both as given without checking their order.
Imports BradeZo.BradeZo
Namespace Global.BradeZo.Utils.Attributes
    ''' <summary>
    ''' Annotates numeric properties with minimum and maximum bounds.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Property, AllowMultiple:=False)>
    Public Class RangeAttribute
        Inherits Attribute

        Public Sub New(minimum As Double, maximum As Double)
            Me.Minimum = minimum
            Me.Maximum = maximum
        End Sub

        Public ReadOnly Property Minimum As Double
        Public ReadOnly Property Maximum As Double
    End Class
End Namespace
