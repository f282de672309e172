Imports System.Numerics

Namespace Core.Scene.SceneGraph

    ''' <summary>
    ''' Shared maths for Custom primitives. A Custom primitive stores its sketch outline as
    ''' <c>Parameters</c>. A straight-edged polygon has <c>2 * anchors + 1</c> values: the anchors, then the depth
    ''' or axis offset. A <i>smooth</i> closed outline has <c>2 * anchors + 2</c> values: the anchors, then a curve
    ''' strength in [0,1], then the depth or axis offset.
    ''' </summary>
    Public Module CustomProfile

        ''' <summary>The most anchors a Custom outline may carry.</summary>
        Public Const MaxVertices As Integer = 32

        ''' <summary>The number of points a smooth outline is flattened to before steps are scaled down.</summary>
        Public Const MaxSamples As Integer = 128

        ''' <summary>The turning of one sampled step, in degrees.</summary>
        Public Const SampleTurnDegrees As Single = 4.0F

        ''' <summary>Corners that turn more than this, in degrees, keep their kink.</summary>
        Public Const SmoothTurnDegrees As Single = 8.5F
        Private ReadOnly SmoothTurnCos As Single = MathF.Cos(SmoothTurnDegrees * MathF.PI / 180.0F)

        ''' <summary>True when <paramref name="p"/> stores a <i>smooth</i> outline.</summary>
        Public Function IsSmooth(p As Single()) As Boolean
            Return p IsNot Nothing AndAlso p.Length Mod 2 = 0
        End Function

        ''' <summary>The number of anchors an outline stores, for either kind.</summary>
        Public Function AnchorCount(p As Single()) As Integer
            Return p.Length \ 2 - If(IsSmooth(p), 1, 0)
        End Function

        ''' <summary>
        ''' The straight-segment outline used to extrude and triangulate. A straight outline is returned as it is.
        ''' A smooth outline is sampled along each edge's Hermite curve. Each edge gets steps in proportion to how
        ''' far it turns. When the total exceeds <see cref="MaxSamples"/>, the steps are scaled down. The last value
        ''' (depth or axis offset) passes through unchanged.
        ''' </summary>
        Public Function Flatten(p As Single(), Optional revolve As Boolean = False) As Single()
            ' The input array itself is returned, not a copy.
            If Not IsSmooth(p) Then Return p

            Dim n = AnchorCount(p)
            Dim s = p(p.Length - 2)
            If n < 3 OrElse n > MaxVertices OrElse Not Single.IsFinite(s) OrElse s < 0.0F OrElse s > 1.0F Then _
                Throw New ArgumentException("Invalid curve anchors or strength.")

            Dim span(n - 1) As (P0 As Vector2, P1 As Vector2, M0 As Vector2, M1 As Vector2)
            Dim turning(n - 1) As Single
            ' Running turn of each edge, sampled at 32 steps. The resampling below uses it to place points
            ' where the edge bends most.
            Dim cum(n - 1)() As Single
            For e As Integer = 0 To n - 1
                Dim p0 = Vertex(p, e), p1 = Vertex(p, (e + 1) Mod n)
                Dim m0 = (p1 - Vertex(p, (e + n - 1) Mod n)) * (0.5F * s),
                    m1 = (Vertex(p, (e + 2) Mod n) - p0) * (0.5F * s)
                If revolve Then
                    ' At the revolution axis the tangent has no X component.
                    If p0.X + p(p.Length - 1) = 0.0F Then m0.X = 0.0F
                    If p1.X + p(p.Length - 1) = 0.0F Then m1.X = 0.0F
                End If
                span(e) = (p0, p1, m0, m1)
                cum(e) = New Single(MaxVertices) {}
                ' With strength zero the tangents are zero, so the edge stays on its chord and
                ' gets one step. The result is then just the anchors.
                If s <= 0.0F Then Continue For
                Dim prevD As Vector2 = Nothing
                Dim prevH = p0
                ' Dividing by the loop bound MaxVertices makes the last sample land at t = 1.
                For k = 1 To MaxVertices
                    Dim h = Hermite(span(e), CSng(k) / MaxVertices), d = h - prevH
                    ' Near-zero steps are skipped so Normalize never sees a zero vector.
                    If d.LengthSquared() > 1.0E-20F Then
                        d = Vector2.Normalize(d)
                        ' Rounding can push the dot product of two unit vectors past ±1, where
                        ' Acos returns NaN.
                        If prevD <> Vector2.Zero Then turning(e) += MathF.Acos(Math.Clamp(Vector2.Dot(prevD, d), -1.0F, 1.0F))
                        prevD = d
                    End If
                    cum(e)(k - 1) = turning(e)
                    prevH = h
                Next
                cum(e)(MaxVertices) = turning(e)
            Next

            Dim div(n - 1) As Integer
            For e As Integer = 0 To n - 1
                ' Steps are the edge's turning in degrees divided by 4, rounded up, with at least
                ' one. An edge turning 90° gets 23 steps, and a straight edge gets 1.
                div(e) = Math.Max(1, CInt(MathF.Ceiling(turning(e) * 180.0F / MathF.PI / SampleTurnDegrees)))
            Next
            Dim total = div.Sum()
            ' Over budget: scale every edge's steps down proportionally.
            If total > MaxSamples Then
                For e As Integer = 0 To n - 1
                    ' Rounding down and the floor of one can leave the sum above MaxSamples by at
                    ' most one per edge. With a total of 200, an edge of 90 becomes 57.
                    div(e) = Math.Max(1, div(e) * MaxSamples \ total)
                Next
            End If

            ' An upper bound of 2·sum gives 2·sum + 1 elements, so the result has the odd-length
            ' straight form.
            Dim result(div.Sum() * 2) As Single
            Dim o = 0
            For e As Integer = 0 To n - 1
                For j = 0 To div(e) - 1
                    ' Resample this edge on its turning, so the points bunch where the bend is tightest.
                    Dim prm = 0.0F
                    ' j = 0 emits the edge's start anchor. The next edge emits the end anchor, so
                    ' each anchor appears once.
                    If j > 0 Then
                        Dim targ = turning(e) * j / div(e)
                        Dim k = 1
                        While k < MaxVertices AndAlso cum(e)(k) < targ
                            k += 1
                        End While
                        Dim c0 = cum(e)(k - 1), c1 = cum(e)(k)
                        ' When the running turning is flat across this bracket, the midpoint is
                        ' taken to avoid dividing by zero. The parameter stays within [0, 1].
                        prm = (k - 1 + If(c1 > c0, (targ - c0) / (c1 - c0), 0.5F)) / MaxVertices
                    End If
                    Dim v = Hermite(span(e), prm)
                    result(o) = v.X : result(o + 1) = v.Y : o += 2
                Next
            Next
            result(result.Length - 1) = p(p.Length - 1)
            Return result
        End Function

        ' Cubic Hermite curve from span.P0 to span.P1 with tangents span.M0 and span.M1.
        Private Function Hermite(
            span As (P0 As Vector2, P1 As Vector2, M0 As Vector2, M1 As Vector2),
            t As Single) As Vector2
            Dim t2 = t * t, t3 = t2 * t
            Return (2 * t3 - 3 * t2 + 1) * span.P0 + (t3 - 2 * t2 + t) * span.M0 + (-2 * t3 + 3 * t2) * span.P1 +
                (t3 - t2) * span.M1
        End Function

        ''' <summary>Null when <paramref name="p"/> is valid for <paramref name="kind"/>; otherwise a short user-facing reason.</summary>
        Public Function ValidationError(
            kind As SceneNode.PrimitiveType, p As Single()) As String
            ' Seven values is the smallest straight outline. OrElse short-circuits, so Length is
            ' never read when p is Nothing.
            If p Is Nothing OrElse p.Length < 7 OrElse p.Length > 64 + If(IsSmooth(p), 2, 1) OrElse AnchorCount(p) < 3 _
                Then Return "Draw a closed outline with 3 to 32 points."
            If p.Any(Function(v) Not Single.IsFinite(v) OrElse Math.Abs(v) > 1000000.0F) _
                Then Return "Profile coordinates must be finite and within one million units."

            If IsSmooth(p) Then
                Dim s = p(p.Length - 2)
                ' A NaN strength was already rejected by the finite check, so a plain range test
                ' is enough.
                If s < 0.0F OrElse s > 1.0F Then _
                    Return "Curve strength must be between zero and one."
                ' The strength is dropped and the last value kept, which gives the 2n + 1 straight
                ' layout.
                Dim anchorError = PolygonValidationError(kind, p.Take(p.Length - 2).Concat({p(p.Length - 1)}).ToArray())
                If anchorError IsNot Nothing Then Return anchorError
                ' The flattened curve must also be in range and a simple polygon.
                Dim shape = Flatten(p, PrimitiveCatalog.IsRevolution(kind))
                If shape.Any(Function(v) Not Single.IsFinite(v) OrElse Math.Abs(v) > 1000000.0F) _
                    Then Return "The curve exceeds the coordinate range. Reduce curve strength or move its points."
                Dim perimeterError = PolygonValidationError(kind, shape)
                Return If(perimeterError Is Nothing, Nothing, "Smooth curve: " & perimeterError & " Reduce curve strength or move its points.")
            End If

            Return PolygonValidationError(kind, p)
        End Function

        Private Function PolygonValidationError(kind As SceneNode.PrimitiveType, p As Single()) As String
            ' This assumes the straight 2n + 1 layout.
            Dim n = p.Length \ 2
            Dim size = p(p.Length - 1)
            ' Not binds tighter than AndAlso, and AndAlso tighter than OrElse. A revolution may
            ' sit on the axis with offset zero, while an extrusion needs a depth above zero.
            If size < 0.0F OrElse Not PrimitiveCatalog.IsRevolution(kind) AndAlso size <= 0.0F _
                Then Return "Depth must be positive; axis offset must be nonnegative."

            Dim area2 = 0.0
            For i = 0 To n - 1
                Dim a = Vertex(p, i), b = Vertex(p, (i + 1) Mod n)
                If Vector2.DistanceSquared(a, b) < 0.00000001F _
                    Then Return "Remove duplicate or very close vertices."
                If PrimitiveCatalog.IsRevolution(kind) AndAlso a.X + size < 0.0F _
                    Then Return "The revolved outline must stay on or to the right of the axis."
                ' Only the magnitude is checked, so either winding is accepted.
                area2 += CDbl(a.X) * b.Y - CDbl(a.Y) * b.X
                For j = i + 1 To n - 1
                    ' Neighbouring edges share an endpoint and would always touch. A triangle
                    ' leaves no pair to test.
                    If j = i + 1 OrElse (i = 0 AndAlso j = n - 1) Then Continue For
                    Dim c = Vertex(p, j), d = Vertex(p, (j + 1) Mod n)
                    If Intersects(a, b, c, d) Then _
                        Return "The outline must not cross or touch itself."
                Next
            Next
            Return If(Math.Abs(area2) < 0.000001, "Draw an outline with nonzero area.", Nothing)
        End Function

        ''' <summary>Vertex <paramref name="i"/> of an outline's polygon part.</summary>
        Public Function Vertex(p As Single(), i As Integer) As Vector2
            Return New Vector2(p(2 * i), p(2 * i + 1))
        End Function

        Private Function Cross(a As Vector2, b As Vector2, c As Vector2) As Double
            Return (CDbl(b.X) - a.X) * (CDbl(c.Y) - a.Y) - (CDbl(b.Y) - a.Y) * (CDbl(c.X) - a.X)
        End Function

        Private Function Intersects(a As Vector2, b As Vector2, c As Vector2, d As Vector2) As Boolean
            ' The box test must come first: for collinear segments every cross product is zero, so
            ' the sign test alone would report disjoint collinear segments as crossing.
            If Math.Max(a.X, b.X) < Math.Min(c.X, d.X) OrElse Math.Max(c.X, d.X) < Math.Min(a.X, b.X) OrElse
               Math.Max(a.Y, b.Y) < Math.Min(c.Y, d.Y) OrElse Math.Max(c.Y, d.Y) < Math.Min(a.Y, b.Y) _
                Then Return False
            ' Zero products count, so touching endpoints and collinear overlap are both reported.
            Return Cross(a, b, c) * Cross(a, b, d) <= 0 AndAlso Cross(c, d, a) * Cross(c, d, b) <= 0
        End Function

        ''' <summary>
        ''' Signed distance from <paramref name="point"/> to the rounded surface built from an outline's edges,
        ''' negative inside. A smooth outline is flattened first. For a revolved profile, edges that lie on the
        ''' axis at <paramref name="revolutionOffset"/> are left out of the distance.
        ''' </summary>
        Public Function Distance(point As Vector2, p As Single(), Optional revolutionOffset As Single = Single.NaN) As Single
            If IsSmooth(p) Then p = Flatten(p, Not Single.IsNaN(revolutionOffset))
            Dim n = p.Length \ 2
            Dim d = Single.PositiveInfinity
            ' Odd-even test for the inside, corrected by each curved edge's bulge.
            Dim inside = False
            For a = 0 To n - 1
                Dim u = Vertex(p, (a + n - 1) Mod n), v = Vertex(p, a), w = Vertex(p, (a + 1) Mod n),
                    xv = Vertex(p, (a + 2) Mod n)
                ' True unless both ends lie exactly on the axis. An on-axis edge adds nothing to
                ' the distance and gets a zero end pair, so it counts only as its straight chord
                ' for the inside test.
                Dim revolved = Single.IsNaN(revolutionOffset) OrElse v.X + revolutionOffset <> 0.0F OrElse w.X + revolutionOffset <> 0.0F
                Dim e = CurvedEdgeDistanceSquared(point, v, w,
                    If(revolved, Ends(u, v, w, xv), Vector2.Zero), inside)
                If revolved Then d = Math.Min(d, e)
                ' The Y test guarantees w.Y ≠ v.Y, so the divisor is never zero.
                If (v.Y > point.Y) <> (w.Y > point.Y) AndAlso
                   point.X < (w.X - v.X) * (point.Y - v.Y) / (w.Y - v.Y) + v.X Then inside = Not inside
            Next
            Return MathF.Sqrt(d) * If(inside, -1.0F, 1.0F)
        End Function

        Private Function Unit(v As Vector2) As Vector2
            ' The floor keeps a zero vector at zero instead of producing NaN.
            Return v / MathF.Sqrt(Math.Max(v.LengthSquared(), 1.0E-30F))
        End Function

        Private Function Cross(u As Vector2, v As Vector2) As Single
            Return u.X * v.Y - u.Y * v.X
        End Function

        ''' <summary>
        ''' The sines of the end angles of an edge's arc. At a gentle corner the end tangent is the average of the
        ''' two edge directions. At a sharp corner it is the edge's own direction, so the corner keeps its kink.
        ''' </summary>
        Friend Function Ends(before As Vector2, a As Vector2, b As Vector2, after As Vector2) As Vector2
            Dim dx = Unit(b - a), dl = Unit(a - before), dn = Unit(after - b)
            ' SmoothTurnCos is cos 8.5°, about 0.989. A sharper corner takes the chord direction,
            ' whose sine is 0, so no bulge is added at that end.
            Dim cs1 = If(Vector2.Dot(dl, dx) >= SmoothTurnCos, Unit(dl + dx), dx)
            Dim cs2 = If(Vector2.Dot(dx, dn) >= SmoothTurnCos, Unit(dx + dn), dx)
            ' The end term is negated so that a symmetric arc gives equal values: a semicircle
            ' yields (1, 1).
            Return New Vector2(Cross(dx, cs1), -Cross(dx, cs2))
        End Function

        Private Function InTriangle(p As Vector2, a As Vector2, b As Vector2, c As Vector2) As Boolean
            Dim d1 = Cross(b - a, p - a), d2 = Cross(c - b, p - b), d3 = Cross(a - c, p - c)
            Return (d1 > 0.0F AndAlso d2 > 0.0F AndAlso d3 > 0.0F) OrElse (d1 < 0.0F AndAlso d2 < 0.0F AndAlso d3 < 0.0F)
        End Function

        ''' <summary>Squared distance to the curve over one edge, whose end angles come from <paramref name="ends"/>.
        ''' The edge is split at a middle point into two circular arcs. <paramref name="inside"/> is toggled for
        ''' each arc's lens and for the triangle between the chord and the middle point, so that the odd-even test
        ''' follows the curve instead of the chord.</summary>
        Friend Function CurvedEdgeDistanceSquared(
            point As Vector2, a As Vector2, b As Vector2, ends As Vector2, ByRef inside As Boolean) As Single
            Dim lens As Boolean = False
            If Math.Abs(ends.X) < 0.0001F AndAlso Math.Abs(ends.Y) < 0.0001F Then _
                Return EdgeDistanceSquared(point, a, b, 0.0F, lens)
            Dim y0 = MathF.Asin(Math.Clamp(ends.X, -1.0F, 1.0F)), y1 = MathF.Asin(Math.Clamp(ends.Y, -1.0F, 1.0F))
            ' The middle point lies on the chord's perpendicular bisector at height
            ' (L/2)·tan(mid). For a semicircle with chord 2, both end angles are 90°, mid is 45°
            ' and m is the apex at height 1. |mid| never exceeds 45°, so the cosine is never zero.
            Dim mid = 0.25F * (y0 + y1)
            Dim edge = b - a
            Dim nx = Unit(edge), ny = New Vector2(-nx.Y, nx.X)
            Dim m = a + (nx * MathF.Cos(mid) + ny * MathF.Sin(mid)) * (0.5F * edge.Length() / MathF.Cos(mid))
            ' Each half's bend is the sine of the angle between its own chord and its end tangent.
            Dim dist = EdgeDistanceSquared(point, a, m, MathF.Sin(y0 - mid), lens)
            If lens Then inside = Not inside
            dist = Math.Min(dist, EdgeDistanceSquared(point, m, b, MathF.Sin(y1 - mid), lens))
            If lens Then inside = Not inside
            ' The triangle between the chord and the middle point swaps sides too.
            If InTriangle(point, a, m, b) Then inside = Not inside
            Return dist
        End Function

        ''' <summary>Squared distance to the circular arc from <paramref name="a"/> to <paramref name="b"/> whose
        ''' bulge is given by <paramref name="bend"/>; a straight segment when the bend is near zero.
        ''' <paramref name="lens"/> is set when the point lies between the chord and the arc.</summary>
        Friend Function EdgeDistanceSquared(point As Vector2, a As Vector2, b As Vector2, bend As Single, ByRef lens As Boolean) As Single
            Dim ab = b - a, ap = point - a
            lens = False
            If Math.Abs(bend) < 0.001F Then
                Return (ap - ab * Math.Clamp(Vector2.Dot(ap, ab) / ab.LengthSquared(), 0.0F, 1.0F)).LengthSquared()
            End If

            Dim length = ab.Length(), sign = If(bend > 0.0F, 1.0F, -1.0F)
            Dim x = ab / length, y = New Vector2(-x.Y, x.X)
            ' Chord = 2·r·sin θ, so r = L / (2·|bend|). Bend 1 gives a semicircle of radius L/2,
            ' and bend 0.5 gives r = L.
            Dim radius = length / (2 * Math.Abs(bend))
            ' The centre sits r·cos θ from the chord midpoint, on the side away from the bulge.
            ' The clamp stops rounding above 1 from producing NaN.
            Dim center = a + 0.5F * ab - y * (sign * radius * MathF.Sqrt(Math.Clamp(1.0F - bend * bend, 0.0F, 1.0F)))
            Dim cp = point - center, ac = a - center, bc = b - center
            Dim sweep = Cross(ac, bc)
            Dim len = cp.Length()
            ' The lens is the part of the circle on the bulging side of the chord.
            lens = sign * Vector2.Dot(ap, y) > 0F AndAlso len < radius
            If Cross(ac, cp) * sweep >= 0.0F AndAlso Cross(cp, bc) * sweep >= 0.0F Then _
                Return (len - radius) * (len - radius)
            Return Math.Min(ap.LengthSquared(), Vector2.DistanceSquared(point, b))
        End Function

    End Module

End Namespace
