' Computes signed distance estimates for the less common primitive shapes, each evaluated at a
' point p in the shape's local frame with its sizes read by position from a float array. Distance
' is the single public entry: it switches on the primitive kind, reads the array slots that case
' needs and returns the distance at p. Box3 and BoxPart are shared helpers for box-like shapes,
' and Dot2 gives a squared 2D length. Kinds without a case throw NotSupportedException, which is
' why FieldMath.PrimitiveDistance handles the basic, profile and text kinds before falling through
' here.
Imports System.Numerics
Imports SdfSceneNode = BradeZo.BradeZo.Core.Scene.SceneGraph.SceneNode
Namespace Core.SDF.Evaluation
''' <summary>
''' Extended primitive distance functions beyond the basic primitives.
''' </summary>
Public Module ExtendedFieldMath
    ''' <summary>
    ''' Squared length of p, so CappedCone can compare distances without taking square roots.
    ''' </summary>
    Private Function Dot2(p As Vector2) As Single
        Return Vector2.Dot(p, p)
    End Function

    ''' <summary>
    ''' Exact box distance for half-extents b: the outside part is the length of the positive
    ''' components of d, and the inside part is the largest component, clamped so each term is zero
    ''' on the other side. Example: p=(2,0,0), b=(1,1,1) gives d=(1,-1,-1), so the result is 1+0=1.
    ''' </summary>
    Private Function Box3(p As Vector3, b As Vector3) As Single
        Dim d = Vector3.Abs(p) - b
        Return Vector3.Max(d, Vector3.Zero).Length() + MathF.Min(MathF.Max(d.X, MathF.Max(d.Y, d.Z)), 0.0F)
    End Function

    ''' <summary>
    ''' Compute the signed distance for an extended primitive.
    ''' Parameters are passed as a float array, in the order
    ''' noted for each primitive.
    ''' </summary>
    Public Function Distance(kind As SdfSceneNode.PrimitiveType, p As Vector3, a As Single()) As Single
        ' The array length is not checked, so an array shorter than a case reads throws
        ' IndexOutOfRangeException.
        Select Case kind
            ' Size is used as half-extents here, unlike Box in FieldMath, which halves its sizes.
            ' Shrinking by the radius and then subtracting it rounds the edges without changing
            ' the outer extent. Example: Size (1,1,1), radius 0.2, p=(2,0,0): Box3 gives 1.2, and
            ' 1.2 minus 0.2 is 1.
            Case SdfSceneNode.PrimitiveType.RoundBox
                ' params: Size(3), Radius
                Return Box3(p, New Vector3(a(0), a(1), a(2)) - New Vector3(a(3))) - a(3)

            Case SdfSceneNode.PrimitiveType.BoxFrame
                ' params: Size(3), FrameThickness
                Dim b = New Vector3(a(0), a(1), a(2))
                Dim e = Vector3.Abs(p) - b
                ' e is the offset from the outer box, and q folds each axis against the frame
                ' thickness, so near-zero values mean the point lies within a bar.
                Dim q = Vector3.Abs(e + New Vector3(a(3))) - New Vector3(a(3))
                ' Each of the three edge groups keeps one axis at its box offset e and the other
                ' two at the folded q, and the minimum unions them.
                Return MathF.Min(MathF.Min(
                            BoxPart(New Vector3(e.X, q.Y, q.Z)),
                            BoxPart(New Vector3(q.X, e.Y, q.Z))),
                            BoxPart(New Vector3(q.X, q.Y, e.Z)))

            Case SdfSceneNode.PrimitiveType.CappedTorus
                ' params: AngleRadians, Major, Minor
                p.X = MathF.Abs(p.X)
                ' sc holds the sine and cosine of the cap angle; mirroring p.X makes the cut
                ' symmetric about the YZ plane.
                Dim sc As New Vector2(MathF.Sin(a(0)), MathF.Cos(a(0)))
                Dim w2 = New Vector2(p.X, p.Y)
                ' The side test sc.Y*p.X > sc.X*p.Y picks the projection onto the cap direction;
                ' otherwise k2 is the distance from the origin in the XY plane.
                Dim k2 As Single = If(sc.Y * p.X > sc.X * p.Y, Vector2.Dot(w2, sc), w2.Length())
                ' Expands the squared distance to the major circle as |p|² + R² − 2R·k2, and Max
                ' against zero keeps rounding from producing a negative square-root argument.
                Return MathF.Sqrt(MathF.Max(Vector3.Dot(p, p) + a(1) * a(1) - 2.0F * a(1) * k2, 0.0F)) - a(2)

            Case SdfSceneNode.PrimitiveType.Link
                ' params: HalfLength, Major, Minor
                Dim q = New Vector3(p.X, MathF.Max(MathF.Abs(p.Y) - a(0), 0.0F), p.Z)
                ' Y has already been pulled toward zero by HalfLength, so points beside the
                ' straight part see a torus ring of radius Major in the XY plane with tube Minor.
                Dim d = New Vector2(q.X, q.Y)
                d = New Vector2(d.Length() - a(1), q.Z)
                Return d.Length() - a(2)

            Case SdfSceneNode.PrimitiveType.HexPrism
                ' params: Radius, Thickness
                p = Vector3.Abs(p)
                ' p is folded into the positive octant, and k reflects the 2D point across a
                ' mirror line, so only one hexagon edge has to be tested.
                Dim k = New Vector2(-0.8660254F, 0.5F)
                Dim q = New Vector2(p.X, p.Y) - 2.0F * MathF.Min(Vector2.Dot(k, New Vector2(p.X, p.Y)), 0.0F) * k
                ' d is the offset to the nearest point on the edge at Y=Radius, with X clamped to
                ' the edge span; its length takes the sign of q.Y−Radius, so points below the edge
                ' count as inside.
                Dim d = q - New Vector2(Math.Clamp(q.X, -0.57735026F * a(0), 0.57735026F * a(0)), a(0))
                ' Thickness acts as a half-depth along Z; the 2D and Z offsets are merged by the
                ' same inside/outside rule as Box3.
                Dim q2 = New Vector2(d.Length() * MathF.Sign(q.Y - a(0)), p.Z - a(1))
                Return MathF.Min(MathF.Max(q2.X, q2.Y), 0.0F) + Vector2.Max(q2, Vector2.Zero).Length()

            Case SdfSceneNode.PrimitiveType.Octahedron
                ' params: HalfSpan (s)
                Dim r = Vector3.Abs(p)
                ' When no axis passes the 3r < f test, the plane value f is returned scaled.
                ' Otherwise q permutes the coordinates so the chosen axis comes first, and the
                ' exact edge distance is computed.
                Dim f = r.X + r.Y + r.Z - a(0)
                Dim q As Vector3
                If 3.0F * r.X < f Then
                    q = r
                ElseIf 3.0F * r.Y < f Then
                    q = New Vector3(r.Y, r.Z, r.X)
                ElseIf 3.0F * r.Z < f Then
                    q = New Vector3(r.Z, r.X, r.Y)
                Else
                    Return f * 0.57735026F
                End If
                ' k clamps the position along the edge to [0, HalfSpan]. Example: HalfSpan 1,
                ' p=(2,0,0): f=1, the Y test passes, so q=(0,0,2), k=1 and the result is
                ' |(0,0,1)|=1.
                Dim k = Math.Clamp(0.5F * (q.Z - q.Y + a(0)), 0.0F, a(0))
                Return New Vector3(q.X, q.Y - a(0) + k, q.Z - k).Length()

            Case SdfSceneNode.PrimitiveType.Pyramid
                ' params: Height (h)
                Dim h = a(0)
                ' After the fold and the 0.5 shifts, the base is a unit square in XZ centred on
                ' the origin, with apex height h.
                Dim m2 = h * h + 0.25F
                p.X = MathF.Abs(p.X)
                p.Z = MathF.Abs(p.Z)
                ' Swapping puts the point in the wedge X ≥ Z, so only one triangular face needs to
                ' be tested.
                If p.Z > p.X Then
                    Dim t = p.X
                    p.X = p.Z
                    p.Z = t
                End If
                p.X -= 0.5F
                p.Z -= 0.5F
                Dim q = New Vector3(p.Z, h * p.Y - 0.5F * p.X, h * p.X + 0.5F * p.Y)
                Dim s = MathF.Max(-q.X, 0.0F)
                Dim t2 = Math.Clamp((q.Y - 0.5F * p.Z) / (m2 + 0.25F), 0.0F, 1.0F)
                Dim a2 = m2 * (q.X + s) * (q.X + s) + q.Y * q.Y
                Dim b2 = m2 * (q.X + 0.5F * t2) * (q.X + 0.5F * t2) + (q.Y - m2 * t2) * (q.Y - m2 * t2)
                ' The face-interior case zeroes the edge term; the sign comes from q.Z and −p.Y,
                ' so any point with Y<0 comes out positive.
                Return MathF.Sqrt(
                    (If(MathF.Min(q.Y, -q.X * m2 - q.Y * 0.5F) > 0.0F, 0.0F, MathF.Min(a2, b2)) + q.Z * q.Z) _
                    / m2) * MathF.Sign(MathF.Max(q.Z, -p.Y))

            Case SdfSceneNode.PrimitiveType.RoundedCylinder
                ' params: Radius, Radius, Height (ra, rb, h)
                Dim d = New Vector2(p.X, p.Z)
                ' ra is the outer radius, rb rounds the edges and h is the half-height. Example:
                ' ra=1, rb=0.2, h=1, p=(2,0,0): w=(1.2,−0.8), so the result is 1.2−0.2=1.
                Dim w = New Vector2(d.Length() - a(0) + a(1), MathF.Abs(p.Y) - a(2) + a(1))
                Return MathF.Min(MathF.Max(w.X, w.Y), 0.0F) + Vector2.Max(w, Vector2.Zero).Length() - a(1)

            Case SdfSceneNode.PrimitiveType.CappedCone
                ' params: Height, Radius(a), Radius(b)
                Dim d = New Vector2(p.X, p.Z)
                Dim q = New Vector2(d.Length(), p.Y)
                ' a(0) is the half-height, a(1) is the radius for Y<0 and a(2) the radius for Y≥0.
                ' ca measures to the flat caps and cb to the slanted side segment starting at k1.
                Dim k1 = New Vector2(a(2), a(0))
                Dim k2 = New Vector2(a(2) - a(1), 2.0F * a(0))
                Dim ca = New Vector2(q.X - MathF.Min(q.X, If(q.Y < 0.0F, a(1), a(2))), MathF.Abs(q.Y) - a(0))
                Dim cb = q - k1 + k2 * Math.Clamp(Vector2.Dot(k1 - q, k2) / Dot2(k2), 0.0F, 1.0F)
                ' The point is inside only when it lies on the inner side of the slant and between
                ' the caps.
                Dim s = If(cb.X < 0.0F AndAlso ca.Y < 0.0F, -1.0F, 1.0F)
                Return s * MathF.Sqrt(MathF.Min(Dot2(ca), Dot2(cb)))

            Case SdfSceneNode.PrimitiveType.RoundCone
                ' params: Height, R1, R2 (h, r1, r2)
                Dim h0 = 2.0F * a(0)
                Dim r1 = a(1)
                Dim r2 = a(2)
                Dim b = (r1 - r2) / h0
                ' b is the side slope; |r1−r2| must not exceed h0, or the square root is NaN.
                Dim q = MathF.Sqrt(1.0F - b * b)
                Dim d = New Vector2(p.X, p.Z)
                Dim w = New Vector2(d.Length(), p.Y + a(0))
                ' kn is the position along the side: below zero the lower sphere is nearest,
                ' beyond q·h0 the upper sphere, and in between the tangent side.
                Dim kn = Vector2.Dot(w, New Vector2(-b, q))
                If kn < 0.0F Then
                    Return w.Length() - r1
                ElseIf kn > q * h0 Then
                    d = w - New Vector2(0.0F, h0)
                    Return d.Length() - r2
                Else
                    Return Vector2.Dot(w, New Vector2(q, b)) - r1
                End If

            Case SdfSceneNode.PrimitiveType.CutSphere
                ' params: Radius, CutHeight (r, h)
                Dim r As Single = a(0)
                Dim h As Single = a(1)
                ' t is the cut circle's radius, which needs |h| ≤ r. A negative s selects the
                ' sphere; otherwise the flat cap at Y=h is used inside radius t, and the rim
                ' beyond it.
                Dim t = MathF.Sqrt(r * r - h * h)
                Dim d = New Vector2(p.X, p.Z)
                Dim w = New Vector2(d.Length(), p.Y)
                Dim s As Single = MathF.Max((h - r) * w.X * w.X + t * t * (h + r - 2.0F * w.Y), h * w.X - t * w.Y)
                If s < 0.0F Then
                    Return w.Length() - r
                ElseIf w.X < t Then
                    Return h - w.Y
                Else
                    d = w - New Vector2(t, h)
                    Return d.Length()
                End If

            Case SdfSceneNode.PrimitiveType.CutHollowSphere
                ' params: Radius, CutHeight, Thickness (r, h, t)
                Dim r = a(0)
                Dim h = a(1)
                Dim t = a(2)
                Dim w2 = MathF.Sqrt(r * r - h * h)
                Dim d = New Vector2(p.X, p.Z)
                Dim q = New Vector2(d.Length(), p.Y)
                ' The line through the origin and the rim splits the cases: on the sphere side the
                ' shell distance applies, otherwise the distance to the rim ring. Both subtract t.
                If h * q.X >= w2 * q.Y Then
                    Return MathF.Abs(q.Length() - r) - t
                Else
                    d = q - New Vector2(w2, h)
                    Return d.Length() - t
                End If

            Case SdfSceneNode.PrimitiveType.SolidAngle
                ' params: AngleRadians, Radius (angle, ra)
                Dim r = a(1)
                Dim c As New Vector2(MathF.Sin(a(0)), MathF.Cos(a(0)))
                Dim d = New Vector2(p.X, p.Z)
                Dim q = New Vector2(d.Length(), p.Y)
                ' l measures to the sphere; mb measures to the cone edge segment clamped to [0,
                ' ra] and is signed by side. Max intersects the two.
                Dim l = q.Length() - r
                Dim mb = (q - c * Math.Clamp(Vector2.Dot(q, c), 0.0F, r)).Length()
                Return MathF.Max(l, mb * MathF.Sign(c.Y * q.X - c.X * q.Y))

            Case SdfSceneNode.PrimitiveType.EllipsoidBound
                ' params: SemiX, SemiY, SemiZ (r.x, r.y, r.z)
                Dim r = New Vector3(a(0), a(1), a(2))
                ' k0*(k0−1)/k1 is an estimate, not exact. At the centre k1 is zero, so the guard
                ' returns minus the smallest semi-axis. Example: semi-axes (2,1,1), p=(4,0,0):
                ' k0=2, k1=1, result 2.
                Dim k0 = (p / r).Length()
                Dim k1 = (p / (r * r)).Length()
                If k1 = 0.0F Then Return -MathF.Min(a(0), MathF.Min(a(1), a(2)))
                Return k0 * (k0 - 1.0F) / k1

            Case SdfSceneNode.PrimitiveType.TriPrismBound
                ' params: PrismHeight, R1 (h, r1)
                Dim pp2 = Vector3.Abs(p)
                ' X is folded but Y stays signed, so the triangle is mirrored only left to right;
                ' a(1) bounds the half-depth along Z.
                Return MathF.Max(pp2.Z - a(1), MathF.Max(pp2.X * 0.8660254F + p.Y * 0.5F, -p.Y) - a(0) * 0.5F)

            Case SdfSceneNode.PrimitiveType.HollowCylinder
                ' params: InnerRadius, OuterRadius, Height
                Dim r2 = 0.5F * (a(0) + a(1))
                Dim rb = 0.5F * (a(1) - a(0))
                Dim d = New Vector2(p.X, p.Z)
                Dim q = Vector2.Abs(New Vector2(d.Length() - r2, p.Y)) - New Vector2(rb, a(2))
                Return Vector2.Max(q, Vector2.Zero).Length() + MathF.Min(MathF.Max(q.X, q.Y), 0.0F)

            Case SdfSceneNode.PrimitiveType.DeathStar
                ' params: SphereRadius, BowlInnerRadius, PlaneDistance (ra, rb, d)
                Dim ra = a(0)
                Dim rb = a(1)
                Dim dd = a(2)
                ' a2 and b2 locate the circle where the two spheres meet along X, so dd must be
                ' nonzero. Points past that rim measure to it; otherwise the result is the big
                ' sphere minus the sphere at (dd,0,0).
                Dim a2 = (ra * ra - rb * rb + dd * dd) / (2.0F * dd)
                Dim b2 = MathF.Sqrt(MathF.Max(ra * ra - a2 * a2, 0.0F))
                Dim d = New Vector2(p.Y, p.Z)
                Dim q = New Vector2(p.X, d.Length())
                If q.X * b2 - q.Y * a2 > dd * MathF.Max(b2 - q.Y, 0.0F) Then
                    Return (q - New Vector2(a2, b2)).Length()
                Else
                    Return MathF.Max(q.Length() - ra, -(q - New Vector2(dd, 0.0F)).Length() + rb)
                End If

            Case SdfSceneNode.PrimitiveType.Rhombus
                ' params: DiagHalfX, DiagHalfZ, Height, Round (la, lb, h, ra)
                p = Vector3.Abs(p)
                ' m is the clamped position along the edge from (la,0) to (0,lb) in XZ, so d is
                ' the offset to the nearest point of that edge.
                Dim m = Math.Clamp((a(0) * p.X - a(1) * p.Z + a(1) * a(1)) / (a(0) * a(0) + a(1) * a(1)), 0.0F, 1.0F)
                Dim d = New Vector2(p.X - a(0) * m, p.Z - a(1) * (1.0F - m))
                ' The sign of the edge line test marks inside the rhombus. The rounding grows
                ' outward and h is the half-height.
                Dim q = New Vector2(d.Length() * MathF.Sign(p.X * a(1) + p.Z * a(0) - a(0) * a(1)) - a(3), p.Y - a(2))
                Return MathF.Min(MathF.Max(q.X, q.Y), 0.0F) + Vector2.Max(q, Vector2.Zero).Length()

            Case Else
                Throw New NotSupportedException($"Unsupported primitive {kind}.")
        End Select
    End Function

    ''' <summary>
    ''' Same rule as Box3, but p is already the per-axis offset from the box faces.
    ''' </summary>
    Private Function BoxPart(p As Vector3) As Single
        Return Vector3.Max(p, Vector3.Zero).Length() + MathF.Min(MathF.Max(p.X, MathF.Max(p.Y, p.Z)), 0.0F)
    End Function
End Module
End Namespace
