Imports System.Numerics

Namespace Utils.Math

    Public Module MathUtils
        Public Const Epsilon As Single = 0.00001F

        ''' <summary>
        ''' Bounds are inclusive. A NaN fails both comparisons and comes back unchanged.
        ''' </summary>
        Public Function Clamp(ByVal value As Single, ByVal min As Single, ByVal max As Single) As Single
            ' Min is tested first, so with inverted bounds such as min 10 and max 0, a value of 5
            ' returns 10 and 20 returns 0.
            If value < min Then Return min
            If value > max Then Return max
            Return value
        End Function

        Public Function Clamp(ByVal value As Vector3, ByVal min As Vector3, ByVal max As Vector3) As Vector3
            ' Each axis is clamped on its own, so (2, -1, 0.5) within 0 to 1 becomes (1, 0, 0.5).
            Return New Vector3(Clamp(value.X, min.X, max.X), Clamp(value.Y, min.Y, max.Y), Clamp(value.Z, min.Z, max.Z))
        End Function

        Public Function Saturate(ByVal value As Single) As Single
            ' A value of 1.5 gives 1 and -0.2 gives 0.
            Return Clamp(value, 0.0F, 1.0F)
        End Function

    End Module

End Namespace
