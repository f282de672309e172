' Packs a sweep's cross-section, path, per-point scales, alternate sections, inner profile and
' twists into one float array, reads them back, checks them, and compiles them into a
' CompiledSweep. Pack writes the layout that the Get readers slice with offsets taken from the two
' header counts, and ReadSections walks the trailing fields. The Get readers do not check the
' header themselves, so HeaderError must pass before they are trusted. ValidationError runs
' HeaderError, the CustomProfile shape checks, InnerError and the path checks, then Compile, and
' returns Compile's ArgumentException message as its error. Compile samples the path with
' SamplePath, spreads scales and twists over it with SampleAlong using the span intervals
' SamplePath records, then builds per-segment frames, mitre planes, bounds and distance
' corrections.
Imports BradeZo.BradeZo.Utils.Math
Imports System.Numerics

' SweepProfile packs the shape of a sweep: a flat cross-section carried along a path
' The packed form is one float array, like the other meshes on a node
' 0: number of cross-section floats
' 1: number of path points, 2 to 16
' 2: curve strength, 0 keeps straight sides and 1 passes smoothly through the points
' 3: cross-section scale, kept positive
' The cross-section follows as x and y for each corner in order
' Then the path comes as x y z for every path point in order, kept within a million in all three
' Then an optional scale for every path point, each at least 0.001
' Then optional fields, each preceded by its index and its float count
' Index 0 holds the inner profile, which Inset can make
' Indexes 1 and up hold alternate sections at those path points
' A last field whose index and count equal the point count holds the twists in degrees
Namespace Core.Scene.SceneGraph

Public Module SweepProfile

    Public Const MaxControlPoints As Integer = 16
    Public Const MaxSegments As Integer = 64
    Friend Const HardCorner As Single = 0.8660254F
    Private Const StraightEnough As Single = 0.9961947F

    Public Const LeastWall As Single = 0.01F

    ''' <summary>
    ''' Builds the packed layout without checking values, since ValidationError or Compile does
    ''' that. Optional fields go inner first, then sections by rising point index, then twists last,
    ''' which is the order ReadSections accepts.
    ''' </summary>
    Public Function Pack(profile As Single(), path As Vector3(), strength As Single, scale As Single,
        Optional pointScales As Single() = Nothing,
        Optional sections As Single()() = Nothing, Optional inner As Single() = Nothing,
        Optional twists As Single() = Nothing) As Single()
        If profile Is Nothing OrElse path Is Nothing Then Throw New ArgumentException("A cross-section and path are required.")
        If pointScales IsNot Nothing AndAlso pointScales.Length <> path.Length Then Throw New ArgumentException("Each path point needs a scale.")
        Dim [optional] As New List(Of Single)
        If inner IsNot Nothing AndAlso inner.Length > 0 Then
            [optional].Add(0)
            [optional].Add(inner.Length)
            [optional].AddRange(inner)
            ' Readers look for optional fields only after a block of point scales, so a block of
            ' ones is written whenever any optional field exists.
            If pointScales Is Nothing Then pointScales = Enumerable.Repeat(1.0F, path.Length).ToArray()
        End If
        If sections IsNot Nothing AndAlso sections.Length > 0 Then
            ' Point 0 always uses the main profile, so its slot must be empty, and the array must
            ' have one slot per path point.
            If sections.Length <> path.Length OrElse (sections(0) IsNot Nothing AndAlso sections(0).Length > 0) Then Throw New ArgumentException("Give one section per path point; the first point uses the profile.")
            For i = 1 To sections.Length - 1
                If sections(i) IsNot Nothing AndAlso sections(i).Length > 0 Then
                    [optional].Add(i)
                    [optional].Add(sections(i).Length)
                    [optional].AddRange(sections(i))
                End If
            Next
            If [optional].Count > 0 AndAlso pointScales Is Nothing Then pointScales = Enumerable.Repeat(1.0F, path.Length).ToArray()
        End If
        ' All-zero twists are left out entirely, so a packed sweep without twists carries no twist
        ' field.
        If twists IsNot Nothing AndAlso twists.Any(Function(v) v <> 0) Then
            If twists.Length <> path.Length Then Throw New ArgumentException("Each path point needs a twist.")
            ' Index and count both equal to the point count mark this as the twist field, and it
            ' must end the array for ReadSections to recognise it.
            [optional].Add(path.Length)
            [optional].Add(path.Length)
            [optional].AddRange(twists)
            If pointScales Is Nothing Then pointScales = Enumerable.Repeat(1.0F, path.Length).ToArray()
        End If
        ' The VB bound is one below the length, so the 3 covers four header floats. For example,
        ' an 8-float profile with 3 points and nothing optional gives bound 20, which is 21
        ' floats.
        Dim floats As Single() = New Single(3 + profile.Length + path.Length * 3 + If(pointScales Is Nothing, 0, pointScales.Length) + [optional].Count) {}
        ' The optional block sits at the very end; the header, profile, path and scales written
        ' below fill the floats before it.
        [optional].CopyTo(floats, floats.Length - [optional].Count)
        floats(0) = profile.Length
        floats(1) = path.Length
        floats(2) = strength
        floats(3) = scale
        Array.Copy(profile, 0, floats, 4, profile.Length)
        For i = 0 To path.Length - 1
            Dim at As Integer = 4 + profile.Length + i * 3
            floats(at) = path(i).X
            floats(at + 1) = path(i).Y
            floats(at + 2) = path(i).Z
        Next
        If pointScales IsNot Nothing Then Array.Copy(pointScales, 0, floats, 4 + profile.Length + path.Length * 3, pointScales.Length)
        Return floats
    End Function

    ''' <summary>
    ''' Slices directly by the header count without checking it, so it relies on a header that has
    ''' already been checked.
    ''' </summary>
    Public Function GetProfile(p As Single()) As Single()
        Return p.Skip(4).Take(CInt(p(0))).ToArray()
    End Function

    Public Function GetPath(p As Single()) As Vector3()
        Dim at As Integer = 4 + CInt(p(0))
        Return Enumerable.Range(0, CInt(p(1))).Select(Function(i) New Vector3(p(at + i * 3), p(at + i * 3 + 1), p(at + i * 3 + 2))).ToArray()
    End Function

    ''' <summary>
    ''' The array length tells whether scales were stored: it equals the base size when they were
    ''' not, and HeaderError otherwise requires at least a full block of them.
    ''' </summary>
    Public Function GetPointScales(p As Single()) As Single()
        Dim count As Integer = CInt(p(1))
        Dim at As Integer = 4 + CInt(p(0)) + count * 3
        If p.Length <> at Then Return p.Skip(at).Take(count).ToArray()
        Return Enumerable.Repeat(1.0F, count).ToArray()
    End Function

    ''' <summary>
    ''' GetSections, GetInner and GetTwists each parse the whole optional block again and keep only
    ''' one of its outputs.
    ''' </summary>
    Public Function GetSections(p As Single()) As Single()()
        Dim sections As Single()() = Nothing
        Dim inner As Single() = Nothing
        Dim twists As Single() = Nothing
        If Not ReadSections(p, sections, inner, twists) Then Throw New ArgumentException("Invalid loft sections.")
        Return sections
    End Function

    Public Function GetInner(p As Single()) As Single()
        Dim sections As Single()() = Nothing
        Dim inner As Single() = Nothing
        Dim twists As Single() = Nothing
        If Not ReadSections(p, sections, inner, twists) Then Throw New ArgumentException("Invalid loft sections.")
        Return inner
    End Function

    Public Function GetTwists(p As Single()) As Single()
        Dim sections As Single()() = Nothing
        Dim inner As Single() = Nothing
        Dim twists As Single() = Nothing
        If Not ReadSections(p, sections, inner, twists) Then Throw New ArgumentException("Invalid loft sections.")
        Return twists
    End Function

    ''' <summary>
    ''' Walks the fields after the point scales and fills one slot per path point. A missing section
    ''' stays an empty array, a missing inner stays empty, and missing twists stay all zero. It
    ''' returns False on any malformed field.
    ''' </summary>
    Private Function ReadSections(p As Single(), ByRef sections As Single()(), ByRef inner As Single(), ByRef twists As Single()) As Boolean
        Dim pointCount As Integer = CInt(p(1))
        ' Fields start after the path's three floats per point and the one-per-point scale block,
        ' hence four floats per point.
        Dim at As Integer = 4 + CInt(p(0)) + pointCount * 4
        Dim previous As Integer = -1
        sections = Enumerable.Repeat(Array.Empty(Of Single)(), pointCount).ToArray()
        inner = Array.Empty(Of Single)()
        twists = New Single(pointCount - 1) {}
        ' With no optional fields, at starts at or beyond the end, so the loop never runs and the
        ' defaults are returned.
        Do While at < p.Length
            ' Each field needs two whole-number header floats before its data.
            If at + 2 > p.Length OrElse p(at) <> MathF.Truncate(p(at)) OrElse p(at + 1) <> MathF.Truncate(p(at + 1)) Then Return False
            Dim index As Integer = CInt(p(at))
            Dim length As Integer = CInt(p(at + 1))
            ' With 3 points, a trailing 3, 3, a, b, c is read as twists. The same index anywhere
            ' else fails the index bound below.
            If index = pointCount AndAlso length = pointCount AndAlso at + 2 + length = p.Length Then
                twists = p.Skip(at + 2).Take(length).ToArray()
                Exit Do
            End If
            ' Indexes must rise strictly, so duplicates and out-of-order fields fail. Each field
            ' must hold 7 to 66 floats, the same bounds HeaderError applies to the main profile.
            If index <= previous OrElse index >= pointCount OrElse length < 7 OrElse length > 66 OrElse at + 2 + length > p.Length Then Return False
            If index = 0 Then
                inner = p.Skip(at + 2).Take(length).ToArray()
            Else
                sections(index) = p.Skip(at + 2).Take(length).ToArray()
            End If
            previous = index
            at += 2 + length
        Loop
        Return True
    End Function

    ' Makes an inner profile inside the closed outer one, with a wall between them
    ' Each point moves in by thickness along the bisector of its two edge normals
    Public Function Inset(profile As Single(), thickness As Single) As Single()
        ' Cloning keeps every float the loops below do not overwrite; only the x and y of each
        ' anchor are replaced.
        Dim inside As Single() = profile.Clone()
        Dim count As Integer = CustomProfile.AnchorCount(profile)
        ' Sums the shoelace cross products, whose sign gives the winding. That decides whether the
        ' left normal of each edge points inward.
        Dim area As Single = 0F
        For i = 0 To count - 1
            Dim a = CustomProfile.Vertex(profile, i)
            Dim b = CustomProfile.Vertex(profile, (i + 1) Mod count)
            area += a.X * b.Y - b.X * a.Y
        Next
        Dim inward As Single = If(area > 0F, 1.0F, -1.0F)
        Dim Normal = Function(direction As Vector2) New Vector2(-direction.Y, direction.X) * inward
        For i = 0 To count - 1
            Dim behind = CustomProfile.Vertex(profile, (i + count - 1) Mod count)
            Dim point = CustomProfile.Vertex(profile, i)
            Dim ahead = CustomProfile.Vertex(profile, (i + 1) Mod count)
            Dim behindNormal = Normal(Vector2.Normalize(point - behind))
            Dim aheadNormal = Normal(Vector2.Normalize(ahead - point))
            Dim bisector = behindNormal + aheadNormal
            ' Opposite edge normals cancel at a needle-like spike. The fallback then uses the
            ' incoming edge's normal instead of normalising a near-zero vector.
            bisector = If(bisector.LengthSquared() < 0.000000000001F, behindNormal, Vector2.Normalize(bisector))
            ' Dividing by the cosine between bisector and edge normal makes both neighbouring
            ' edges move in by exactly thickness. The 0.25 floor caps the corner's travel at four
            ' times the thickness on very sharp corners.
            Dim inside_point = point + bisector * (thickness / MathF.Max(Vector2.Dot(bisector, behindNormal), 0.25F))
            inside(2 * i) = inside_point.X
            inside(2 * i + 1) = inside_point.Y
        Next
        For i = 0 To count - 1
            Dim outerEdge = CustomProfile.Vertex(profile, (i + 1) Mod count) - CustomProfile.Vertex(profile, i)
            Dim innerEdge = CustomProfile.Vertex(inside, (i + 1) Mod count) - CustomProfile.Vertex(inside, i)
            ' An inner edge that reverses or almost vanishes against its outer edge means the
            ' offsets have crossed over, so the wall cannot fit.
            If Vector2.Dot(outerEdge, innerEdge) <= 0.000001F * outerEdge.LengthSquared() Then Throw New ArgumentException("The wall is too thick for this shape.")
        Next
        Return inside
    End Function

    ' Checks a typed inner shape fits a closed outer one, with a wall between them
    ' Nothing means it fits
    Public Function InnerError(inner As Single(), outer As Single()) As String
        ' Both shapes are compared through their flattened rings, so curved parts are checked as
        ' the straight pieces Flatten produces.
        Dim ring As Single() = CustomProfile.Flatten(inner, False)
        Dim outerRing As Single() = CustomProfile.Flatten(outer, False)
        Dim count As Integer = ring.Length \ 2
        Dim outerCount As Integer = outerRing.Length \ 2
        Dim lowest As New Vector2(Single.MaxValue)
        Dim highest As New Vector2(Single.MinValue)
        For i = 0 To outerCount - 1
            lowest = Vector2.Min(lowest, CustomProfile.Vertex(outerRing, i))
            highest = Vector2.Max(highest, CustomProfile.Vertex(outerRing, i))
        Next
        ' The wall is 1% of the outer ring's larger bounding-box side; for an outer ring 10 wide
        ' and 4 tall, gap is 0.1.
        Dim gap As Single = LeastWall * MathF.Max(highest.X - lowest.X, highest.Y - lowest.Y)
        For i = 0 To count - 1
            Dim point = CustomProfile.Vertex(ring, i)
            Dim nextPoint = CustomProfile.Vertex(ring, (i + 1) Mod count)
            ' A distance of at most -gap is treated as lying inside the outer ring by at least the
            ' wall. Each inner vertex and each edge midpoint must pass.
            If CustomProfile.Distance(point, outerRing, Single.NaN) > -gap OrElse CustomProfile.Distance((point + nextPoint) * 0.5F, outerRing, Single.NaN) > -gap Then Return "The inner profile must lie inside the outer one, with a wall all round."
            For j = 0 To outerCount - 1
                ' The point checks alone can miss an inner edge that cuts across a narrow outer
                ' notch, so every pair of edges is also tested.
                If SegmentsCross(point, nextPoint, CustomProfile.Vertex(outerRing, j), CustomProfile.Vertex(outerRing, (j + 1) Mod outerCount)) Then Return "The inner profile must not cross the outer one."
            Next
        Next
        For i = 0 To outerCount - 1
            ' Outer corners that poke inward are checked against the inner ring from the other
            ' side, catching cases where inner points alone stay clear.
            If CustomProfile.Distance(CustomProfile.Vertex(outerRing, i), ring, Single.NaN) < gap Then Return "The inner profile comes too close to the outer one: leave a wall all round."
        Next
        Return Nothing
    End Function

    ' Two segments cross when the ends of each lie strictly on opposite sides of the other
    Private Function SegmentsCross(a As Vector2, b As Vector2, c As Vector2, d As Vector2) As Boolean
        ' Side is the z of the 2D cross product and gives the signed side of r relative to the
        ' line from p to q.
        Dim Side = Function(p As Vector2, q As Vector2, r As Vector2) (q.X - p.X) * (r.Y - p.Y) - (q.Y - p.Y) * (r.X - p.X)
        Dim s1 As Single = Side(c, d, a)
        Dim s2 As Single = Side(c, d, b)
        Dim s3 As Single = Side(a, b, c)
        Dim s4 As Single = Side(a, b, d)
        ' Any zero side, such as a touch or a collinear overlap, is not counted as a crossing.
        Return (s1 > 0) <> (s2 > 0) AndAlso (s3 > 0) <> (s4 > 0) AndAlso s1 <> 0 AndAlso s2 <> 0 AndAlso s3 <> 0 AndAlso s4 <> 0
    End Function

    ' Checks the sizes, point counts, optional fields, twists, point scales, curve strength and scale
    Private Function HeaderError(p As Single()) As String
        ' The lower bound 17 is 4 header floats, a 7-float profile and two 3-float points. The
        ' upper bound 1240 is 4 + 66 + 48 + 16 scales + sixteen 68-float fields + an 18-float
        ' twist field.
        If p Is Nothing OrElse p.Length < 17 OrElse p.Length > 1240 Then Return "A valid cross-section and 2 to 16 path points are required."
        ' Every float is checked here, including the counts and the optional field headers.
        If p.Any(Function(v) Not Single.IsFinite(v) OrElse MathF.Abs(v) > 1000000.0F) Then Return "Sweep parameters must be finite and within one million units."
        If p(0) <> MathF.Truncate(p(0)) OrElse p(1) <> MathF.Truncate(p(1)) Then Return "Invalid sweep point counts."
        If p(0) < 7 OrElse p(0) > 66 OrElse p(1) < 2 OrElse p(1) > MaxControlPoints Then Return "Invalid sweep point counts."
        Dim length As Integer = 4 + CInt(p(0)) + CInt(p(1)) * 3
        ' Anything beyond the path must start with a full block of point scales.
        If p.Length <> length AndAlso p.Length < length + CInt(p(1)) Then Return "Invalid sweep point counts."
        If p.Length > length Then
            Dim sections As Single()() = Nothing
            Dim inner As Single() = Nothing
            Dim twists As Single() = Nothing
            If Not ReadSections(p, sections, inner, twists) Then Return "Invalid loft sections."
        End If
        ' Safe to call here, because ReadSections has just accepted the fields or none exist.
        Dim twistDegrees As Single() = GetTwists(p)
        If twistDegrees.Any(Function(v) MathF.Abs(v) > 3600) Then Return "Twists must be within ten turns."
        Dim scales As Single() = GetPointScales(p)
        If scales.Any(Function(v) v < 0.001F) Then Return "Point scales must be at least 0.001."
        If p(2) < 0.0F OrElse p(2) > 1.0F Then Return "Path curve strength must be between zero and one."
        If p(3) <= 0.0F Then Return "Cross-section scale must be positive."
        Return Nothing
    End Function

    ' Checks the full sweep and returns its compiled shape only when it is valid
    Public Function ValidationError(p As Single(), Optional ByRef compiled As CompiledSweep = Nothing) As String
        compiled = Nothing
        Dim message As String = HeaderError(p)
        If message IsNot Nothing Then Return message
        message = CustomProfile.ValidationError(SceneNode.PrimitiveType.ExtrudedCustom, GetProfile(p))
        If message IsNot Nothing Then Return "Cross-section: " + message
        Dim path As Vector3() = GetPath(p)
        ' Sections are read only when optional fields follow the point scales.
        If p.Length > 4 + CInt(p(0)) + path.Length * 4 Then
            Dim sections As Single()() = GetSections(p)
            For i = 1 To sections.Length - 1
                ' message is always Nothing on entry here, so empty slots leave it unset and skip
                ' the return.
                If sections(i).Length > 0 Then message = CustomProfile.ValidationError(SceneNode.PrimitiveType.ExtrudedCustom, sections(i))
                If message IsNot Nothing Then Return $"Section at point {i + 1}: " + message
            Next
        End If
        Dim inner As Single() = GetInner(p)
        If inner.Length > 0 Then
            message = CustomProfile.ValidationError(SceneNode.PrimitiveType.ExtrudedCustom, inner)
            If message IsNot Nothing Then Return "Inner profile: " + message
            ' One inner profile is used at every path point, so it must fit the main profile and
            ' every alternate section.
            message = InnerError(inner, GetProfile(p))
            If message IsNot Nothing Then Return message
            Dim sections As Single()() = GetSections(p)
            For i = 1 To sections.Length - 1
                If sections(i).Length = 0 Then Continue For
                message = InnerError(inner, sections(i))
                If message IsNot Nothing Then Return $"Section at point {i + 1}: " + message
            Next
        End If
        ' The squared threshold of 1e-8 means the points must be at least 0.0001 apart; a sweep
        ' that ends where it starts is rejected.
        If Vector3.DistanceSquared(path(0), path(path.Length - 1)) < 0.00000001F Then Return "Choose an open path with distinct start and end points."
        For i = 1 To path.Length - 1
            If Vector3.DistanceSquared(path(i - 1), path(i)) < 0.00000001F Then Return "Path points must not be duplicated or very close."
        Next
        ' Compile repeats the header check and adds the sampled-path checks; its ArgumentException
        ' text becomes the returned error, and compiled is set only on success.
        Try
            compiled = Compile(p)
            Return Nothing
        Catch ex As ArgumentException
            Return ex.Message
        End Try
    End Function

    ' Turns the control points into the display path with Catmull Rom splines
    ' Strength runs from a straight polyline at zero to the full spline at one
    ' Each span is split evenly, and points where the curve runs nearly straight are dropped
    Public Function SamplePath(anchors As Vector3(), strength As Single, Optional intervals As List(Of Integer) = Nothing) As Vector3()
        ' When intervals is given, it receives, for each returned point, the index of the
        ' control-point span it lies on.
        If anchors Is Nothing OrElse anchors.Length < 2 OrElse anchors.Length > MaxControlPoints OrElse
            Not Single.IsFinite(strength) OrElse strength < 0.0F OrElse strength > 1.0F Then
            Throw New ArgumentException("Choose 2 to 16 path points and a curve strength from zero to one.")
        End If

        ' At zero strength each span gives one sample, its start anchor, so the result is the
        ' control polyline. Otherwise the segment budget is shared: 2 points give 64 divisions and
        ' 16 points give 4.
        Dim divisions As Integer = If(strength = 0.0F, 1, MaxSegments \ (anchors.Length - 1))
        Dim curve As New List(Of Vector3)
        Dim at As New List(Of Integer)
        For i = 0 To anchors.Length - 2
            Dim a As Vector3 = anchors(i)
            Dim b As Vector3 = anchors(i + 1)
            ' Interior tangents are half the neighbouring chord, as in Catmull Rom, and end spans
            ' use their own chord. Scaling by strength blends toward straight sides.
            Dim outTangent As Vector3 = (If(i = 0, b - a, (b - anchors(i - 1)) * 0.5F)) * strength
            Dim inTangent As Vector3 = (If(i = anchors.Length - 2, b - a, (anchors(i + 2) - a) * 0.5F)) * strength
            For j = 0 To divisions - 1
                Dim t As Single = CSng(j) / divisions
                Dim t2 As Single = t * t
                Dim t3 As Single = t2 * t
                ' Cubic Hermite basis. At t = 0 it gives a exactly, and t never reaches 1 here, so
                ' each span's end is the next span's start.
                curve.Add((2.0F * t3 - 3.0F * t2 + 1.0F) * a + (t3 - 2.0F * t2 + t) * outTangent + (-2.0F * t3 + 3.0F * t2) * b + (t3 - t2) * inTangent)
                at.Add(i)
            Next
        Next
        ' The final anchor is added explicitly because the inner loop stops short of t = 1.
        curve.Add(anchors(anchors.Length - 1))
        at.Add(anchors.Length - 2)

        Dim points As New List(Of Vector3) From {curve(0)}
        If intervals IsNot Nothing Then
            intervals.Clear()
            intervals.Add(0)
        End If
        For i = 1 To curve.Count - 2
            Dim incoming As Vector3 = curve(i) - points(points.Count - 1)
            Dim outgoing As Vector3 = curve(i + 1) - curve(i)
            ' AndAlso binds before OrElse, so the first sample of each span is always kept when
            ' intervals are wanted. That is how SampleAlong and Compile later find where each
            ' control point starts.
            If intervals IsNot Nothing AndAlso at(i) <> at(i - 1) OrElse Not (incoming.LengthSquared() > 0.0F) OrElse Not (outgoing.LengthSquared() > 0.0F) OrElse
                Not (Vector3.Dot(Vector3.Normalize(incoming), Vector3.Normalize(outgoing)) > StraightEnough) Then
                points.Add(curve(i))
                If intervals IsNot Nothing Then intervals.Add(at(i))
            End If
        Next
        points.Add(curve(curve.Count - 1))
        If intervals IsNot Nothing Then intervals.Add(anchors.Length - 2)
        Return points.ToArray()
    End Function

    ' Spreads one value per control point over the sampled path by arc length
    ' Hermite curves with harmonic mean tangents keep the values from overshooting
    Private Function SampleAlong(values As Single(), path As Vector3(), intervals As List(Of Integer)) As Single()
        ' Needs the intervals SamplePath filled for this same path, except when all values are
        ' equal.
        Dim sampled As Single() = New Single(path.Length - 1) {}
        ' Equal values return before intervals are read, which lets Compile pass an empty interval
        ' list in that case.
        If values.All(Function(v) v = values(0)) Then
            Array.Fill(sampled, values(0))
            Return sampled
        End If
        Dim gaps As Single() = New Single(values.Length - 2) {}
        Dim tangents As Single() = New Single(values.Length - 1) {}
        For i = 0 To values.Length - 2
            gaps(i) = values(i + 1) - values(i)
        Next
        tangents(0) = gaps(0)
        tangents(values.Length - 1) = gaps(values.Length - 2)
        For i = 1 To values.Length - 2
            ' The harmonic mean is used only when both neighbouring gaps share a sign; otherwise
            ' the tangent stays zero, so the curve is flat at local peaks. Gaps 1 and 3 give
            ' 2·1·3/4 = 1.5.
            If gaps(i - 1) * gaps(i) > 0.0F Then tangents(i) = 2.0F * gaps(i - 1) * gaps(i) / (gaps(i - 1) + gaps(i))
        Next
        For i = 0 To values.Length - 2
            Dim firstIndex As Integer = intervals.FindIndex(Function(v) v = i)
            ' The last control point's index never appears in intervals, so the final span runs to
            ' the path's end.
            Dim lastIndex As Integer = If(i = values.Length - 2, path.Length - 1, intervals.FindIndex(Function(v) v = i + 1))
            Dim lengths As Single() = New Single(lastIndex - firstIndex) {}
            For j = firstIndex + 1 To lastIndex
                lengths(j - firstIndex) = lengths(j - firstIndex - 1) + Vector3.Distance(path(j - 1), path(j))
            Next
            For j = firstIndex To lastIndex
                ' t is the share of the span's arc length reached so far, so uneven sample spacing
                ' does not distort the values.
                Dim t As Single = lengths(j - firstIndex) / lengths(lastIndex - firstIndex)
                Dim t2 As Single = t * t
                Dim t3 As Single = t2 * t
                sampled(j) = (2.0F * t3 - 3.0F * t2 + 1.0F) * values(i) + (t3 - 2.0F * t2 + t) * tangents(i) +
                    (3.0F * t2 - 2.0F * t3) * values(i + 1) + (t3 - t2) * tangents(i + 1)
            Next
        Next
        Return sampled
    End Function

    ' Returns the sweep used to build and measure it, rejecting cusps, collapsed areas, and sharp folds
    Public Function Compile(p As Single()) As CompiledSweep
        Dim invalid As String = HeaderError(p)
        If invalid IsNot Nothing Then Throw New ArgumentException(invalid)

        ' indexes holds the path points that carry a section, starting with point 0 for the main
        ' profile, and profiles keeps them in the same order.
        Dim indexes As New List(Of Integer) From {0}
        Dim profiles As New List(Of Single()) From {GetProfile(p)}
        Dim sections As Single()() = GetSections(p)
        For i = 1 To sections.Length - 1
            If sections(i).Length <> 0 Then
                indexes.Add(i)
                profiles.Add(sections(i))
            End If
        Next
        Dim reach As Single() = New Single(profiles.Count - 1) {}
        For i = 0 To profiles.Count - 1
            Dim ring As Single() = CustomProfile.Flatten(profiles(i), False).Clone()
            For j = 0 To ring.Length \ 2 - 1
                ring(2 * j) *= p(3)
                ring(2 * j + 1) *= p(3)
                If MathF.Abs(ring(2 * j)) > 1000000.0F OrElse MathF.Abs(ring(2 * j + 1)) > 1000000.0F Then Throw New ArgumentException("The scaled cross-section exceeds the coordinate range.")
                ' reach is each ring's largest distance from the origin, used for bounds and slope
                ' limits below.
                reach(i) = MathF.Max(reach(i), CustomProfile.Vertex(ring, j).Length())
            Next
            For j = 0 To ring.Length \ 2 - 1
                ' Neighbouring flattened vertices must be more than 1e-8 apart after scaling.
                If Vector2.DistanceSquared(CustomProfile.Vertex(ring, j), CustomProfile.Vertex(ring, (j + 1) Mod (ring.Length \ 2))) < 0.0000000000000001F Then Throw New ArgumentException("The scaled cross-section is too small.")
            Next
            profiles(i) = ring
        Next
        Dim maximumReach As Single = reach.Max()
        Dim scales As Single() = GetPointScales(p)
        Dim sampleIntervals As New List(Of Integer)
        Dim uniformScale = scales.All(Function(v) v = scales(0))
        Dim twistDegrees As Single() = GetTwists(p)
        Dim twisted As Boolean = twistDegrees.Any(Function(v) v <> 0)
        ' Intervals are needed only when scales, sections or twists vary along the path.
        Dim path As Vector3() = SamplePath(GetPath(p), p(2), If(uniformScale AndAlso indexes.Count = 1 AndAlso Not twisted, Nothing, sampleIntervals))
        Dim sampledScales As Single() = SampleAlong(scales, path, sampleIntervals)
        Dim sampledTwist As Single() = If(twisted, SampleAlong(twistDegrees, path, sampleIntervals).Select(Function(v) v * (MathF.PI / 180.0F)).ToArray(), New Single(path.Length - 1) {})
        ' The largest ring at its largest point scale must still stay within the coordinate range.
        If maximumReach * scales.Max() > 1000000.0F Then Throw New ArgumentException("The tapered cross-section exceeds the coordinate range.")

        ' One segment joins each pair of neighbouring sampled points.
        Dim segments As SweepSegment() = New SweepSegment(path.Length - 2) {}
        For i = 0 To segments.Length - 1
            Dim difference As Vector3 = path(i + 1) - path(i)
            Dim length As Single = difference.Length()
            If Not Single.IsFinite(length) OrElse length < 0.0001F Then Throw New ArgumentException("The path has a cusp or very short sampled segment. Move its points or reduce curve strength.")
            If Vector3.Abs(path(i)).X > 1000000.0F OrElse Vector3.Abs(path(i)).Y > 1000000.0F OrElse Vector3.Abs(path(i)).Z > 1000000.0F Then Throw New ArgumentException("The curved path exceeds the coordinate range.")
            segments(i) = New SweepSegment With {
                .Start = path(i),
                .Length = length,
                .Tangent = difference / length,
                .StartScale = sampledScales(i),
                .EndScale = sampledScales(i + 1),
                .StartTwist = sampledTwist(i),
                .EndTwist = sampledTwist(i + 1)
            }
        Next

        ' Spreads each pair of neighbouring sections over the segments between their path points
        ' and measures how far the shape moves between them
        Dim separations As Single() = New Single(profiles.Count - 1) {}
        ' For each pair of neighbouring sections, the blend runs 0 to 1 by arc length over the
        ' samples between their path points. A section at the last path point has no interval
        ' entry, so the path end is used instead.
        For i = 0 To indexes.Count - 2
            Dim first As Integer = sampleIntervals.FindIndex(Function(v) v = indexes(i))
            Dim last As Integer = If(indexes(i + 1) = sections.Length - 1, path.Length - 1, sampleIntervals.FindIndex(Function(v) v = indexes(i + 1)))
            Dim span As Single = 0.0F
            Dim advance As Single = 0.0F
            For j = first To last - 1
                span += segments(j).Length
            Next
            separations(i) = Separation(profiles(i), profiles(i + 1))
            For j = first To last - 1
                segments(j).FromSection = i
                segments(j).ToSection = i + 1
                segments(j).StartBlend = advance / span
                advance += segments(j).Length
                segments(j).EndBlend = advance / span
            Next
            ' Later segments hold the newer section until a later pair overwrites them.
            For j = last To segments.Length - 1
                segments(j).FromSection = i + 1
                segments(j).ToSection = i + 1
            Next
        Next
        ' A dot below -0.5 means consecutive segments turn by more than 120 degrees.
        For i = 1 To segments.Length - 1
            If Vector3.Dot(segments(i - 1).Tangent, segments(i).Tangent) < -0.5F Then Throw New ArgumentException("The path turns too sharply. Add intermediate points or smooth the bend.")
        Next

        Dim previousTangent As New Vector3()
        Dim reference As New Vector3()
        Dim bounds As BoundingBox = BoundingBox.Empty
        For i = 0 To segments.Length - 1
            Dim segment As SweepSegment = segments(i)
            Dim tangent As Vector3 = segment.Tangent
            If i = 0 Then
                ' The first reference is any unit vector perpendicular to the first tangent,
                ' avoiding UnitY when the tangent is nearly parallel to it.
                reference = Vector3.Normalize(Vector3.Cross(If(MathF.Abs(tangent.Y) < 0.95F, Vector3.UnitY, Vector3.UnitZ), tangent))
            Else
                Dim turn As Single = Vector3.Dot(previousTangent, tangent)
                If turn < -0.5F Then Throw New ArgumentException("The path turns too sharply. Add intermediate points or smooth the bend.")
                ' A quaternion with the cross product as vector and 1 + dot as scalar, once
                ' normalised, is the smallest rotation taking the previous tangent onto this one.
                ' Carrying the reference with it keeps the cross-section from spinning along the
                ' path.
                Dim rotation As Quaternion = Quaternion.Normalize(New Quaternion(Vector3.Cross(previousTangent, tangent), 1.0F + turn))
                reference = Vector3.Transform(reference, rotation)
                ' Projecting out the tangent and renormalising stops rounding drift from building
                ' up over many segments.
                reference = Vector3.Normalize(reference - tangent * Vector3.Dot(reference, tangent))
            End If
            segment.Normal = reference
            ' Interior joints are cut on the plane halfway between neighbouring tangents, so
            ' adjacent segments meet on a shared mitre.
            segment.StartPlane = If(i = 0, tangent, Vector3.Normalize(segments(i - 1).Tangent + tangent))
            segment.EndPlane = If(i = segments.Length - 1, tangent, Vector3.Normalize(tangent + segments(i + 1).Tangent))
            Dim capCosine As Single = MathF.Min(Vector3.Dot(tangent, segment.StartPlane), Vector3.Dot(tangent, segment.EndPlane))
            ' A mitre plane more than 60 degrees from the tangent would stretch the cross-section
            ' more than twofold.
            If capCosine < 0.5F Then Throw New ArgumentException("The path turns too sharply. Add intermediate points or smooth the bend.")
            segment.ProfileRadius = MathF.Max(reach(segment.FromSection), reach(segment.ToSection))
            Dim profileExtent As Single = segment.ProfileRadius * MathF.Max(segment.StartScale, segment.EndScale)
            ' Corners sharper than HardCorner keep the plain tangent direction rather than the
            ' mitre plane.
            segment.StartDirection = If(i = 0 OrElse Vector3.Dot(segments(i - 1).Tangent, tangent) < HardCorner, tangent, segment.StartPlane)
            segment.EndDirection = If(i = segments.Length - 1 OrElse Vector3.Dot(tangent, segments(i + 1).Tangent) < HardCorner, tangent, segment.EndPlane)
            Dim lineExtent As Single = 0.15F * segment.Length * ((segment.StartDirection - tangent).Length() + (segment.EndDirection - tangent).Length())
            ' Dividing by capCosine covers the stretch of the profile on a slanted mitre cut;
            ' lineExtent adds room for the bend between the end directions.
            segment.BoundRadius = profileExtent / capCosine + lineExtent

            ' Bounds how steeply taper, blending between sections and twist tilt the surface on this segment
            ' The bend shortens the inner side, so the slopes grow as the swing widens
            Dim swing As Single = MathF.Acos(Math.Clamp(Vector3.Dot(segment.StartDirection, segment.EndDirection), -1.0F, 1.0F))
            ' Taper and section blending both move the surface sideways along the segment. For
            ' radius 1, scale 1 to 2 and length 4 with no bend or sections, tilt is 0.25.
            Dim tilt As Single = (segment.ProfileRadius * MathF.Abs(segment.EndScale - segment.StartScale) +
                separations(segment.FromSection) * MathF.Max(segment.StartScale, segment.EndScale) *
                    (segment.EndBlend - segment.StartBlend)) /
                (segment.Length * MathF.Max(0.25F, 1.0F - swing * profileExtent / segment.Length))
            Dim twist As Single = MathF.Abs(segment.EndTwist - segment.StartTwist) * profileExtent /
                (segment.Length * MathF.Max(0.25F, 1.0F - swing * profileExtent / segment.Length))
            ' Combines both slopes into one factor of at least 1; the example above gives about
            ' 1.03.
            segment.DistanceCorrection = MathF.Sqrt(1 + tilt * tilt + twist * twist)

            Dim segmentEnd As Vector3 = segment.Start + tangent * segment.Length
            Dim blockRadius As Vector3 = New Vector3(segment.BoundRadius)
            bounds = BoundingBox.Union(bounds, New BoundingBox(Vector3.Min(segment.Start, segmentEnd) - blockRadius, Vector3.Max(segment.Start, segmentEnd) + blockRadius))
            segments(i) = segment
            previousTangent = tangent
        Next
        ' Each joint takes the larger factor of the two segments meeting there. Raw factors 1.0,
        ' 1.5 and 1.2 become 1.5 on every segment.
        Dim rawCorrections As Single() = segments.Select(Function(segment) segment.DistanceCorrection).ToArray()
        For i = 0 To segments.Length - 1
            segments(i).StartCorrection = MathF.Max(rawCorrections(i), rawCorrections(Math.Max(i - 1, 0)))
            segments(i).EndCorrection = MathF.Max(rawCorrections(i), rawCorrections(Math.Min(i + 1, segments.Length - 1)))
            segments(i).DistanceCorrection = MathF.Max(segments(i).StartCorrection, segments(i).EndCorrection)
        Next

        ' Scales the inner profile and adds it after the sections
        Dim innerSlot As Integer = -1
        Dim inner As Single() = GetInner(p)
        If inner.Length > 0 Then
            Dim ring As Single() = CustomProfile.Flatten(inner, False).Clone()
            For i = 0 To ring.Length \ 2 - 1
                ring(2 * i) *= p(3)
                ring(2 * i + 1) *= p(3)
            Next
            innerSlot = profiles.Count
            profiles.Add(ring)
        End If
        Return New CompiledSweep(profiles.ToArray(), segments, bounds, innerSlot)
    End Function

    ' Reports the largest distance from the vertices and edge midpoints of either profile to the other
    Private Function Separation(a As Single(), b As Single()) As Single
        ' The result is the larger of the two directed distances, so the order of a and b does not
        ' matter.
        Dim x As Single = 0.0F
        For direction = 0 To 1
            Dim first As Single() = If(direction = 0, a, b)
            Dim second As Single() = If(direction = 0, b, a)
            Dim count As Integer = first.Length \ 2
            For i = 0 To count - 1
                Dim point = CustomProfile.Vertex(first, i)
                x = MathF.Max(x, MathF.Abs(CustomProfile.Distance(point, second, Single.NaN)))
                x = MathF.Max(x, MathF.Abs(CustomProfile.Distance((point + CustomProfile.Vertex(first, (i + 1) Mod count)) * 0.5F, second, Single.NaN)))
            Next
        Next
        Return x
    End Function

End Module

End Namespace
