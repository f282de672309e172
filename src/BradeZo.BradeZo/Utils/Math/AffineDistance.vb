Imports System.Numerics

Namespace Utils.Math

    Public Module AffineDistance

        ''' <summary>
        ''' Turns local distances into world units from a transform's inverse. The geometric mean of the
        ''' inverse's max-row and max-column sums bounds its spectral norm from above, so the reciprocal
        ''' never overstates how far the forward transform stretches a distance. A non-finite or
        ''' non-positive bound means the inverse is unusable and throws.
        ''' </summary>
        Public Function ScaleFromInverse(ByVal inverse As Matrix4x4) As Single
            ' Only the upper-left 3x3 enters the sums, because translation does not change
            ' distances. The max row sum is the infinity norm and the max column sum is the
            ' 1-norm.
            Dim maxRows As Single = MathF.Max(MathF.Abs(inverse.M11) + MathF.Abs(inverse.M12) + MathF.Abs(inverse.M13),
                                              MathF.Max(MathF.Abs(inverse.M21) + MathF.Abs(inverse.M22) + MathF.Abs(inverse.M23),
                                                        MathF.Abs(inverse.M31) + MathF.Abs(inverse.M32) + MathF.Abs(inverse.M33)))
            Dim maxCols As Single = MathF.Max(MathF.Abs(inverse.M11) + MathF.Abs(inverse.M21) + MathF.Abs(inverse.M31),
                                              MathF.Max(MathF.Abs(inverse.M12) + MathF.Abs(inverse.M22) + MathF.Abs(inverse.M32),
                                                        MathF.Abs(inverse.M13) + MathF.Abs(inverse.M23) + MathF.Abs(inverse.M33)))
            ' The product is formed in Double so that large sums cannot overflow Single before the
            ' root. For example, an inverse of 2 times identity gives 2 and 2, a bound of 2 and a
            ' scale of 0.5.
            Dim scaleBound As Double = System.Math.Sqrt(CDbl(maxRows) * CDbl(maxCols))
            If Not Double.IsFinite(scaleBound) OrElse scaleBound <= 0R Then
                Throw New ArgumentException("Invalid inverse transform.")
            End If
            ' The bound is positive and finite here, so the reciprocal is finite.
            Return CSng(1R / scaleBound)
        End Function

    End Module

End Namespace
