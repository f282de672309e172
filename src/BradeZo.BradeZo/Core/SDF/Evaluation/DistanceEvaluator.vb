Imports System.Numerics
Imports BradeZo.BradeZo.Core.SDF
Imports BradeZo.BradeZo.Utils.Math

Namespace Core.SDF.Evaluation

''' <summary>
''' High-level distance queries against an <see cref="ISdf"/> root.
''' </summary>
''' <remarks>
''' The evaluator does not mutate the root.
''' </remarks>
Public Module DistanceEvaluator

    ''' <summary>
    ''' Returns the signed distance from <paramref name="worldPoint"/> to <paramref name="root"/>.
    ''' Negative inside, positive outside, ~0 on the surface.
    ''' </summary>
    Public Function Evaluate(root As ISdf, worldPoint As Vector3) As Single
        If root Is Nothing Then Throw New ArgumentNullException(NameOf(root))
        Return root.GetDistance(worldPoint)
    End Function

    ''' <summary>
    ''' Distance clamped from above: anything beyond <paramref name="maxDistance"/> is reported
    ''' as <paramref name="maxDistance"/>.
    ''' </summary>
    Public Function EvaluateClamped(root As ISdf, worldPoint As Vector3, maxDistance As Single) As Single
        Dim d As Single = Evaluate(root, worldPoint)
        ' Clamps from above only. Negative distances and NaN pass through unchanged, since NaN >
        ' max is false.
        Return If(d > maxDistance, maxDistance, d)
    End Function

    ''' <summary>
    ''' Estimates the outward surface normal at <paramref name="worldPoint"/> using central
    ''' differences. The result is normalised when the gradient is not zero; a zero gradient
    ''' returns <see cref="Vector3.Zero"/> so callers can fall back gracefully.
    ''' </summary>
    Public Function EstimateNormal(root As ISdf, worldPoint As Vector3, Optional epsilon As Single = 0.001F) As Vector3
        Dim ex As New Vector3(epsilon, 0, 0)
        Dim ey As New Vector3(0, epsilon, 0)
        Dim ez As New Vector3(0, 0, epsilon)

        ' Six samples in total. Each difference is about 2 × epsilon × the gradient, and that
        ' scale cancels when normalised.
        Dim dx As Single = Evaluate(root, worldPoint + ex) - Evaluate(root, worldPoint - ex)
        Dim dy As Single = Evaluate(root, worldPoint + ey) - Evaluate(root, worldPoint - ey)
        Dim dz As Single = Evaluate(root, worldPoint + ez) - Evaluate(root, worldPoint - ez)

        Dim g As New Vector3(dx, dy, dz)
        ' A field that does not change within epsilon skips Normalize, which would turn a zero
        ' vector into NaN.
        If g.LengthSquared() > 0F Then g = Vector3.Normalize(g)
        Return g
    End Function

    ''' <summary>
    ''' Inside test: a strictly negative distance is "inside".
    ''' Surface points (<c>d = 0</c>) report false.
    ''' </summary>
    Public Function IsPointInside(root As ISdf, worldPoint As Vector3) As Boolean
        ' NaN distances also report false.
        Return Evaluate(root, worldPoint) < 0F
    End Function

    ''' <summary>
    ''' Cheap rejection test based on the host's bounding box. Returns +∞ when the point lies
    ''' outside the bound by more than <paramref name="cullMargin"/> world units; otherwise
    ''' defers to <see cref="Evaluate(ISdf, Vector3)"/>.
    ''' </summary>
    Public Function EvaluateWithBoundsCull(root As ISdf, worldPoint As Vector3, Optional cullMargin As Single = 0F) As Single
        Dim b As BoundingBox = root.GetBounds()
        ' An invalid box never culls. The +∞ returned is a sentinel, not a distance, so it cannot
        ' be used as a bound.
        If b.IsValid() AndAlso DistanceOutsideAabb(b, worldPoint) > cullMargin Then
            Return Single.PositiveInfinity
        End If
        Return Evaluate(root, worldPoint)
    End Function

    ''' <summary>
    ''' Euclidean distance to the nearest point of the box, 0 inside or on it. For example, box
    ''' (0,0,0)–(1,1,1) and p (4, 5, 0.5) give dx 3, dy 4, so 5.
    ''' </summary>
    Private Function DistanceOutsideAabb(box As BoundingBox, p As Vector3) As Single
        Dim dx As Single = 0, dy As Single = 0, dz As Single = 0
        If p.X < box.Min.X Then
            dx = box.Min.X - p.X
        ElseIf p.X > box.Max.X Then
            dx = p.X - box.Max.X
        End If
        If p.Y < box.Min.Y Then
            dy = box.Min.Y - p.Y
        ElseIf p.Y > box.Max.Y Then
            dy = p.Y - box.Max.Y
        End If
        If p.Z < box.Min.Z Then
            dz = box.Min.Z - p.Z
        ElseIf p.Z > box.Max.Z Then
            dz = p.Z - box.Max.Z
        End If
        Dim sq As Single = dx * dx + dy * dy + dz * dz
        If sq = 0F Then Return 0F
        Return CType(Math.Sqrt(sq), Single)
    End Function

End Module
End Namespace
