' Blends signed distances with a polynomial smooth minimum whose width k rounds the seam. Max and
' subtraction reuse it through negation, and any k of zero or less falls back to the hard
' operator.
Namespace Utils.Math

    Public Module SdfOps

        Public Function SMinPoly(ByVal a As Single, ByVal b As Single, ByVal k As Single) As Single
            If k <= 0.0F Then Return System.Math.Min(a, b)
            ' Where |a-b| >= k, h clamps to 0 or 1 and the exact min returns; at a = b = 0 and k =
            ' 1, h is 0.5 and the result dips to -0.25.
            Dim h As Single = System.Math.Max(0.0F, System.Math.Min(1.0F, 0.5F + 0.5F * (b - a) / k))
            Return Lerp(b, a, h) - k * h * (1.0F - h)
        End Function

        Public Function SMaxPoly(ByVal a As Single, ByVal b As Single, ByVal k As Single) As Single
            If k <= 0.0F Then Return System.Math.Max(a, b)
            Return -SMinPoly(-a, -b, k)
        End Function

        Public Function SSubPoly(ByVal a As Single, ByVal b As Single, ByVal k As Single) As Single
            If k <= 0.0F Then Return System.Math.Max(a, -b)
            Return SMaxPoly(a, -b, k)
        End Function

        Public Function Lerp(ByVal a As Single, ByVal b As Single, ByVal t As Single) As Single
            Return a + (b - a) * t
        End Function

    End Module

End Namespace
