' An axis-aligned box kept as two corners. It offers an inside-out Empty, which any Union absorbs,
' and an infinite Unbounded for space with no limit. IsValid and IsFinite gate Expanded and
' TransformAABB. TransformAABB carries a box through a matrix by moving its center and widening
' its half-extents from the absolute linear entries, so the result always encloses the moved box.
Imports System.Numerics

Namespace Utils.Math

    Public Structure BoundingBox
        Public Property Min As Vector3
        Public Property Max As Vector3

        Public Sub New(ByVal min As Vector3, ByVal max As Vector3)
            Me.Min = min
            Me.Max = max
        End Sub

        ''' <summary>
        ''' Min at +infinity and Max at -infinity make this box fail IsValid, and it acts as the
        ''' identity for Union: Union(Empty, b) keeps every coordinate of b. Its Center is NaN,
        ''' since +infinity plus -infinity is undefined.
        ''' </summary>
        Public Shared ReadOnly Property Empty As BoundingBox
            Get
                Return New BoundingBox(New Vector3(Single.PositiveInfinity), New Vector3(Single.NegativeInfinity))
            End Get
        End Property

        Public Shared ReadOnly Property Unbounded As BoundingBox
            Get
                Return New BoundingBox(New Vector3(Single.NegativeInfinity), New Vector3(Single.PositiveInfinity))
            End Get
        End Property

        ''' <summary>
        ''' Unbounded passes IsValid but fails here, and Empty fails both, so IsFinite alone is
        ''' enough to know a box is a real, bounded region.
        ''' </summary>
        Public ReadOnly Property IsFinite As Boolean
            Get
                Return IsValid() AndAlso Single.IsFinite(Min.X) AndAlso Single.IsFinite(Min.Y) AndAlso Single.IsFinite(Min.Z) AndAlso
                       Single.IsFinite(Max.X) AndAlso Single.IsFinite(Max.Y) AndAlso Single.IsFinite(Max.Z)
            End Get
        End Property

        Public ReadOnly Property Center As Vector3
            Get
                Return (Min + Max) * 0.5F
            End Get
        End Property

        Public ReadOnly Property Size As Vector3
            Get
                Return Max - Min
            End Get
        End Property

        Public Function IsValid() As Boolean
            Return Min.X <= Max.X AndAlso Min.Y <= Max.Y AndAlso Min.Z <= Max.Z
        End Function

        Public Shared Function Union(ByVal a As BoundingBox, ByVal b As BoundingBox) As BoundingBox
            Dim minPoint As New Vector3(System.Math.Min(a.Min.X, b.Min.X), System.Math.Min(a.Min.Y, b.Min.Y), System.Math.Min(a.Min.Z, b.Min.Z))
            Dim maxPoint As New Vector3(System.Math.Max(a.Max.X, b.Max.X), System.Math.Max(a.Max.Y, b.Max.Y), System.Math.Max(a.Max.Z, b.Max.Z))
            Return New BoundingBox(minPoint, maxPoint)
        End Function

        Public Function Expanded(ByVal delta As Single) As BoundingBox
            If Not IsValid() OrElse Not IsFinite Then Return Me
            ' A negative delta shrinks the box; shrinking a box of size 1 by -1 leaves Min above
            ' Max, so the result fails IsValid.
            Dim pad As New Vector3(delta, delta, delta)
            Return New BoundingBox(Min - pad, Max + pad)
        End Function

        ''' <summary>
        ''' The affine image of an axis-aligned box, as an axis-aligned box: each output half-extent is the
        ''' sum of |m_ij| times the matching input half-extent, which over-covers the exact image but never
        ''' under-covers it — the correct conservativeness for clipping and culling. An invalid box comes
        ''' back empty, and a box that is not finite comes back unbounded.
        ''' </summary>
        Public Shared Function TransformAABB(ByVal box As BoundingBox, ByVal matrix As Matrix4x4) As BoundingBox
            If Not box.IsValid() Then Return Empty
            If Not box.IsFinite Then Return Unbounded
            Dim center As Vector3 = (box.Min + box.Max) * 0.5F
            Dim half As Vector3 = (box.Max - box.Min) * 0.5F
            Dim m As Matrix4x4 = matrix
            ' Vector3.Transform adds the translation row, while the half-extents below use only
            ' the upper 3x3 and leave the fourth column unread. With a 45° turn about Z and half
            ' (1,1,0), newHalf.X is cos 45° + |-sin 45°| ≈ 1.414.
            Dim newCenter As Vector3 = Vector3.Transform(center, matrix)
            Dim newHalf As New Vector3(
                System.Math.Abs(m.M11) * half.X + System.Math.Abs(m.M21) * half.Y + System.Math.Abs(m.M31) * half.Z,
                System.Math.Abs(m.M12) * half.X + System.Math.Abs(m.M22) * half.Y + System.Math.Abs(m.M32) * half.Z,
                System.Math.Abs(m.M13) * half.X + System.Math.Abs(m.M23) * half.Y + System.Math.Abs(m.M33) * half.Z)
            Return New BoundingBox(newCenter - newHalf, newCenter + newHalf)
        End Function

    End Structure

End Namespace
