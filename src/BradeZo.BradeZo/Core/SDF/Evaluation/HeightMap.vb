' Turns a grayscale image into a cached, downsampled height grid that displaces signed-distance
' surfaces, and measures 2D profiles and the solids extruded or revolved from them. Load decodes
' the file, box-filters it to a Size-square grid of 0..1 heights, records the steepest neighbour
' step, and caches the grid by path and write time. Sample reads the grid by UV, SampleMapped
' projects a 3D point to UVs first, and Displace offsets a distance by the sampled height while
' shrinking the caller's step factor no further than StepFactor allows. ProfileSolidDistance
' reduces a 3D point to profile coordinates and hands them to ProfileDistance, which dispatches on
' the primitive kind.
Imports System.Numerics
Imports BradeZo.BradeZo.Core.Rendering.D3D
Imports BradeZo.BradeZo.Core.Scene.SceneGraph

Namespace Core.SDF.Evaluation

''' <summary>A grayscale height tile, box-filtered <see cref="Level"/> times from its 512-texel source down to a <see cref="Size"/>-square
''' grid. <see cref="Load"/> keeps one grid per file and rebuilds it whenever the file's write time changes.</summary>
Public NotInheritable Class HeightMap

    ''' <summary>How many times the 512-texel source is halved.</summary>
    Public Const Level As Integer = 2
    ''' <summary>Tile edge at <see cref="Level"/>: <c>512 >> Level</c>.</summary>
    Public Const Size As Integer = 512 >> Level
    ''' <summary>Cap on the step-reduction divisor in <see cref="StepFactor"/>.</summary>
    Public Const MostSteepness As Single = 24.0!

    ''' <summary>
    ''' Row-major Size by Size heights in 0..1, indexed as y * Size + x by Sample.
    ''' </summary>
    Private ReadOnly _heights As Single()

    ''' <summary>The largest height difference between horizontally or vertically neighbouring texels, wrapping at the tile edges.
    ''' Multiplied by <see cref="SurfaceMaterial.HeightAmount"/> it bounds the displacement's slope.</summary>
    Public ReadOnly Property Steepest As Single

    Private Sub New(heights As Single(), largest As Single)
        _heights = heights
        Me.Steepest = largest
    End Sub

    ''' <summary>Loads the tile at <paramref name="path"/> and builds its grid once per path and write time. Returns Nothing when the file
    ''' is missing or unreadable.</summary>
    Public Shared Function Load(path As String) As HeightMap
        If String.IsNullOrEmpty(path) Then Return Nothing
        Try
            Dim written = IO.File.GetLastWriteTimeUtc(path)
            SyncLock CacheLock
                ' Starts as Nothing so TryGetValue has a tuple to fill; a miss leaves the default
                ' tuple, which the write-time test then ignores.
                Dim cached As (WrittenAt As DateTime, Map As HeightMap) = Nothing
                ' A hit needs the exact stored write time, so any change to the file falls through
                ' and rebuilds the grid. The lock covers only lookup and store, so concurrent
                ' loads of one path may each decode it, and the later store replaces the earlier
                ' entry.
                If Cache.TryGetValue(path, cached) AndAlso cached.WrittenAt = written Then Return cached.Map
            End SyncLock
            ' 512 texels square and RGBA, the red channel standing in for the gray value.
            Dim rgba = D3D11Renderer.LoadTexture(path)
            Dim width = 512
            Dim cells = New Integer(width * width - 1) {}
            For i = 0 To cells.Length - 1
                ' Every fourth byte is the red channel of one RGBA texel, so rgba must hold at
                ' least 512 * 512 * 4 bytes.
                cells(i) = rgba(i * 4)
            Next
            ' Each pass halves the edge: 512 to 256 to 128 at Level 2, leaving width equal to
            ' Size.
            For k = 1 To Level
                Dim half = width \ 2
                Dim coarser = New Integer(half * half - 1) {}
                For y = 0 To half - 1
                    For x = 0 To half - 1
                        Dim o0 = 2 * y * width + 2 * x
                        ' Averages a 2x2 block, and the +2 rounds to nearest rather than down: 10,
                        ' 11, 12 and 13 sum to 46, plus 2 is 48, integer-divided by 4 gives 12.
                        coarser(y * half + x) = (cells(o0) + cells(o0 + 1) + cells(o0 + width) + cells(o0 + width + 1) + 2) \ 4
                    Next
                Next
                ' The coarser grid replaces cells, and width becomes its edge, so the next pass
                ' reads the halved data.
                cells = coarser
                width = half
            Next
            Dim heights = New Single(cells.Length - 1) {}
            Dim largest = 0.0!
            For y = 0 To width - 1
                For x = 0 To width - 1
                    ' Maps byte values 0..255 to heights 0..1.
                    heights(y * width + x) = cells(y * width + x) / 255.0!
                    ' Mod wraps the right neighbour of the last column to column 0, matching how
                    ' Sample repeats the tile.
                    largest = Math.Max(largest, Math.Abs(cells(y * width + x) - cells(y * width + ((x + 1) Mod width))) / 255.0!)
                    ' The same test downward, with the last row compared against row 0.
                    largest = Math.Max(largest, Math.Abs(cells(y * width + x) - cells(((y + 1) Mod width) * width + x)) / 255.0!)
                Next
            Next
            ' The grid is built before the second lock, so a failed decode never reaches the
            ' cache.
            Dim map As New HeightMap(heights, largest)
            SyncLock CacheLock
                Cache(path) = (written, map)
            End SyncLock
            Return map
        Catch ex As Exception When TypeOf ex Is IO.IOException OrElse
                                   TypeOf ex Is UnauthorizedAccessException OrElse
                                   TypeOf ex Is NotSupportedException OrElse
                                   TypeOf ex Is ArgumentException OrElse
                                   TypeOf ex Is InvalidOperationException OrElse
                                   TypeOf ex Is Runtime.InteropServices.COMException
            ' Only these exception types turn into Nothing; any other propagates to the caller.
            Return Nothing
        End Try
    End Function

    ''' <summary>The bilinearly interpolated height at UV <paramref name="u"/>,<paramref name="v"/>, repeating at the tile edges. A
    ''' non-finite coordinate reads as 0.5.</summary>
    Public Function Sample(u As Single, v As Single) As Single
        ' Subtracting half a texel puts texel centres on whole coordinates: u = 0 gives x = -0.5,
        ' between texel 127 and texel 0.
        Dim x = u * Size - 0.5!
        Dim y = v * Size - 0.5!
        ' Infinite or NaN UVs would make the floors and indices meaningless, so a neutral mid
        ' height comes back instead.
        If Not Single.IsFinite(x) OrElse Not Single.IsFinite(y) Then Return 0.5!
        Dim x0 = MathF.Floor(x)
        Dim y0 = MathF.Floor(y)
        ' fx and fy are the 0..1 fractions used as bilinear weights.
        Dim fx = x - x0
        Dim fy = y - y0
        #Disable Warning IDE0045, IDE0046, IDE0289
        Dim wrap = Function(value As Single)
                       ' x0 is already whole, so CLng only converts it, and Mod keeps the sign of
                       ' its operand: -1 Mod 128 is -1, which the next line lifts to 127.
                       Dim slot = CInt(CLng(value) Mod Size)
                       Return If(slot >= 0, slot, slot + Size)
                   End Function
        Dim xa = wrap(x0)
        Dim xb = wrap(x0 + 1.0!)
        Dim ya = wrap(y0)
        Dim yb = wrap(y0 + 1.0!)
        #Enable Warning IDE0045, IDE0046, IDE0289
        ' Blends horizontally along both rows, then blends those two results vertically: fx = 0.5
        ' weights texels 127 and 0 equally.
        Dim hy0 = _heights(ya * Size + xa) * (1.0! - fx) + _heights(ya * Size + xb) * fx
        Dim hy1 = _heights(yb * Size + xa) * (1.0! - fx) + _heights(yb * Size + xb) * fx
        Return hy0 * (1.0! - fy) + hy1 * fy
    End Function

    ''' <summary>The tile's height at <paramref name="p"/> with surface normal <paramref name="normal"/>, projected by
    ''' <paramref name="mapping"/> at <paramref name="tiling"/>. <paramref name="place"/>, when given, transforms the UVs before sampling.</summary>
    Public Function SampleMapped(p As Numerics.Vector3, normal As Numerics.Vector3, mapping As TextureMapping,
                                 tiling As Single, Optional place As Numerics.Matrix3x2? = Nothing) As Single
        ' With no placement the identity matrix leaves the UVs unchanged.
        Dim transform = If(place, Numerics.Matrix3x2.Identity)
        Dim field = Function(u As Single, v As Single) As Single
                        ' Vector2.Transform applies the whole 3x2 matrix, translation included,
                        ' before the UV reaches Sample.
                        Dim t = Numerics.Vector2.Transform(New Numerics.Vector2(u, v), transform)
                        Return Sample(t.X, t.Y)
                    End Function
        ' Relies on the enum's ordering, so Spherical and every member declared after it take this
        ' wrapped path.
        If mapping >= TextureMapping.Spherical Then
            ' A whole number of repeats around the axis, so the texture meets itself at the seam.
            Dim w = Math.Max(MathF.Round(tiling), 1.0!)
            ' Atan2 over 2 pi gives -0.5..0.5 turns, scaled by w repeats: tiling 2.6 rounds to w =
            ' 3, three whole repeats around Y.
            Dim azimuth = MathF.Atan2(p.Z, p.X) * (1.0! / (2.0! * MathF.PI)) * w
            ' Spherical maps the polar angle to 0..1 from pole to pole, repeating max(w / 2, 1)
            ' times (1.5 for w = 3); the other mappings here use -p.Y * tiling, so V runs down the
            ' Y axis.
            Dim height = If(mapping = TextureMapping.Spherical, MathF.Acos(Math.Clamp(p.Y / Math.Max(p.Length(), 1.0E-06!), -1.0!, 1.0!)) * (1.0! / MathF.PI) * Math.Max(w * 0.5!, 1.0!), -p.Y * tiling)
            Return field(azimuth, height)
        End If

        Dim pn = Numerics.Vector3.Abs(normal)
        ' Mappings that are neither Box nor Planar keep this weight and project from above onto
        ' the XZ plane.
        Dim blend = New Numerics.Vector3(0.0!, 1.0!, 0.0!)
        If mapping = TextureMapping.Box Then
            ' Fourth powers sharpen the blend toward the dominant axis, and the division makes the
            ' weights sum to 1: normal (0.6, 0.8, 0) gives 0.1296 and 0.4096, which become 0.24
            ' and 0.76. The 1e-20 floor stops a zero normal from dividing by zero.
            blend = pn * pn * pn * pn
            blend /= Math.Max(blend.X + blend.Y + blend.Z, 1.0E-20!)
        ElseIf mapping = TextureMapping.Planar Then
            ' Picks one axis: X only when it strictly exceeds both others, otherwise Y when it
            ' exceeds Z, otherwise Z, so ties fall toward Y or Z.
            blend = If(pn.X > pn.Y AndAlso pn.X > pn.Z, Numerics.Vector3.UnitX, If(pn.Y > pn.Z, Numerics.Vector3.UnitY, Numerics.Vector3.UnitZ))
        End If
        Dim result = 0.0!
        ' Skipping zero weights avoids sampling projections that add nothing; each axis projects
        ' onto the plane of the other two.
        If blend.X > 0.0! Then result += blend.X * field(p.Z * tiling, p.Y * tiling)
        If blend.Y > 0.0! Then result += blend.Y * field(p.X * tiling, p.Z * tiling)
        If blend.Z > 0.0! Then result += blend.Z * field(p.X * tiling, p.Y * tiling)
        Return result
    End Function

    ''' <summary>The multiplier on a sphere trace's step over a surface the tile displaces, ``1 / (1 + HeightAmount * Steepest *
    ''' frequency * 1.5)``, with the divisor capped at <see cref="MostSteepness"/>.</summary>
    Public Function StepFactor(material As SurfaceMaterial) As Single
        ' The tile's texel frequency along the surface: the tiling rounded up to a whole number,
        ' divided by the smaller UV scale, times Size. Tiling 1 and UV scale 1 give 128.
        Dim frequency = Math.Max(material.Tiling, MathF.Round(material.Tiling)) / Math.Min(material.UvScale.X, material.UvScale.Y) * Size
        ' With HeightAmount 0.05, Steepest 0.1 and frequency 128 the divisor is 1 + 0.96 = 1.96, a
        ' factor of about 0.51; the cap keeps the factor at or above 1/24.
        Return 1.0! / Math.Min(1.0! + material.HeightAmount * Steepest * frequency * 1.5!, MostSteepness)
    End Function

    ''' <summary>The signed distance at <paramref name="point"/> with the tile, read through <paramref name="projection"/>, displacing
    ''' the surface given by <paramref name="plain"/> along its normal by <see cref="SurfaceMaterial.HeightAmount"/> around
    ''' <see cref="SurfaceMaterial.HeightMid"/>. Far from the surface only the tile's offset range is applied. <paramref name="factor"/> is
    ''' multiplied by the step reduction the displacement needs.</summary>
    Public Function Displace(material As SurfaceMaterial, point As Numerics.Vector3, distance As Single,
                             plain As System.Func(Of Numerics.Vector3, Single), projection As Numerics.Matrix4x4,
                             distanceScale As Single, ByRef factor As Single) As Single
        Dim amount = material.HeightAmount
        ' No displacement amount leaves the distance and factor untouched.
        If amount <= 0.0! Then Return distance
        Dim mid = material.HeightMid
        ' Out of the tile's reach: offset by its range instead of sampling it.
        If Math.Abs(distance) > 2.0! * amount Then Return If(distance > 0.0!, distance - amount * (1.0! - mid), distance + amount * mid)
        ' The finite-difference step stays below a tenth of the displacement and a thousandth of
        ' the scene scale, but never below 1e-6.
        Dim epsilon = Math.Max(1.0E-06!, Math.Min(amount * 0.1!, distanceScale * 0.001!))
        ' Forward differences of the plain surface against the given distance; distance must be
        ' plain(point) for this gradient to hold.
        Dim plainGradient = (New Numerics.Vector3(plain(point + New Numerics.Vector3(epsilon, 0.0!, 0.0!)),
            plain(point + New Numerics.Vector3(0.0!, epsilon, 0.0!)),
            plain(point + New Numerics.Vector3(0.0!, 0.0!, epsilon))) - New Numerics.Vector3(distance)) / epsilon
        ' Scales the displacement by the plain field's gradient length, so a field that is not
        ' unit-gradient still moves its surface by about amount.
        Dim gradient = amount * plainGradient.Length()
        Dim transformedNormal = Numerics.Vector3.TransformNormal(plainGradient, projection)
        ' A zero gradient falls back to straight up so the projection blend still has a normal.
        transformedNormal = If(transformedNormal.LengthSquared() > 0.0!, Numerics.Vector3.Normalize(transformedNormal), Numerics.Vector3.UnitY)
        #Disable Warning IDE0046
        ' Heights are sampled in projection space, and every neighbour sample reuses the normal
        ' found at point.
        Dim heightAt =
            Function(at As Numerics.Vector3) SampleMapped(Numerics.Vector3.Transform(at, projection), transformedNormal,
                material.Mapping, material.Tiling, material.Place)
        #Enable Warning IDE0046
        Dim height = heightAt(point)
        Dim heightDelta = New Numerics.Vector3(heightAt(point + New Numerics.Vector3(epsilon, 0.0!, 0.0!)),
            heightAt(point + New Numerics.Vector3(0.0!, epsilon, 0.0!)),
            heightAt(point + New Numerics.Vector3(0.0!, 0.0!, epsilon))) - New Numerics.Vector3(height)
        ' A local slope of 10 units per unit with gradient 0.05 gives 1 / (1 + 2 * 0.05 * 10) =
        ' 0.5; Max keeps the multiplier no smaller than the tile-wide bound from StepFactor.
        factor *= Math.Max(1.0! / (1.0! + 2.0! * gradient * heightDelta.Length() / epsilon), StepFactor(material))
        ' Heights above mid pull the surface outward and below mid push it inward, by gradient
        ' times the height's distance from mid.
        Return distance - gradient * (height - mid)
    End Function

    ''' <summary>
    ''' Keys on the path case-insensitively and stores the write time each grid was built from.
    ''' </summary>
    Private Shared ReadOnly Cache As New Dictionary(Of String, (WrittenAt As DateTime, Map As HeightMap))(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Guards Cache, which every HeightMap instance and thread shares.
    ''' </summary>
    Private Shared ReadOnly CacheLock As New Object()

End Class

''' <summary>2D signed distances of the planar profile catalog, and the distances of the solids made by extruding or revolving them.</summary>
Module ProfileMath

    ''' <summary>The 2D signed distance of profile <paramref name="kind"/> at <paramref name="point"/>, with its dimensions in
    ''' <paramref name="p"/>. Custom profiles are flattened and measured by <see cref="CustomProfile.Distance"/>.</summary>
    Public Function ProfileDistance(kind As SceneNode.PrimitiveType, point As Vector2, p As Single()) As Single
        ' Custom kinds skip the catalog cases and are measured as a flattened outline.
        If PrimitiveCatalog.IsCustom(kind) Then
            Return CustomProfile.Distance(point, CustomProfile.Flatten(p, PrimitiveCatalog.IsRevolution(kind)), Single.NaN)
        End If
        ' Clearing the low bit makes two kinds that differ only in bit 0 share one case. point is
        ' a Vector2 passed by value, so the folds below change only this copy.
        Select Case CInt(kind) And Not 1
            Case SceneNode.PrimitiveType.ExtrudedCircle
                Return point.Length() - p(0)
            Case SceneNode.PrimitiveType.ExtrudedBox
                Return Box2D(point, New Vector2(p(0), p(1)))
            Case SceneNode.PrimitiveType.ExtrudedRoundBox
                ' Shrinks the box by the corner radius and then grows the distance back, so p(0)
                ' and p(1) stay the outer half extents: p = (1, 0.5, 0.2) measures an inner box of
                ' (0.8, 0.3) and subtracts 0.2.
                Return Box2D(point, New Vector2(p(0), p(1)) - New Vector2(p(2))) - p(2)
            Case SceneNode.PrimitiveType.ExtrudedTriangle
                Dim root3 = MathF.Sqrt(3.0!)
                ' Folds onto the right half and shifts the point so one edge lies along Y = 0;
                ' points past the slanted edge are then reflected across it.
                point.X = MathF.Abs(point.X) - p(0)
                point.Y += p(0) / root3
                If point.X + root3 * point.Y > 0.0! Then point = New Vector2(point.X - root3 * point.Y, -root3 * point.X - point.Y) * 0.5!
                point.X -= Math.Clamp(point.X, -2.0! * p(0), 0.0!)
                ' After the clamp only the offset from the edge segment remains, with its sign
                ' taken from the side of that edge.
                Return -point.Length() * MathF.Sign(point.Y)
            Case SceneNode.PrimitiveType.ExtrudedHexagon
                Dim edge = New Vector2(-0.8660254!, 0.5!)
                ' Folds into one wedge by mirroring across the symmetry lines, then measures
                ' against the single edge at height p(0), so p(0) is the distance from centre to
                ' each edge.
                point = Vector2.Abs(point)
                point -= 2.0! * MathF.Min(Vector2.Dot(edge, point), 0.0!) * edge
                point -= New Vector2(Math.Clamp(point.X, -0.57735026! * p(0), 0.57735026! * p(0)), p(0))
                Return point.Length() * MathF.Sign(point.Y)
            Case SceneNode.PrimitiveType.ExtrudedTrapezoid
                ' p(0) is the bottom half width, p(1) the top half width and p(2) the half height.
                Dim lowerHalfWidth = p(0), upperHalfWidth = p(1), trapHeight = p(2)
                point.X = MathF.Abs(point.X)
                Dim ca = New Vector2(upperHalfWidth, trapHeight)
                Dim cb = New Vector2(upperHalfWidth - lowerHalfWidth, 2.0! * trapHeight)
                ' cc measures from the top or bottom edge, choosing the half width by which side
                ' of the centre the point lies on.
                Dim cc = New Vector2(point.X - MathF.Min(point.X, If(point.Y < 0.0!, lowerHalfWidth, upperHalfWidth)), MathF.Abs(point.Y) - trapHeight)
                Dim cd = point - ca + cb * Math.Clamp(Vector2.Dot(ca - point, cb) / Vector2.Dot(cb, cb), 0.0!, 1.0!)
                ' Negative only when the point is inside the slanted side and between the caps.
                Return If(cd.X < 0.0! AndAlso cc.Y < 0.0!, -1.0!, 1.0!) * MathF.Sqrt(MathF.Min(Vector2.Dot(cc, cc), Vector2.Dot(cd, cd)))
            Case SceneNode.PrimitiveType.ExtrudedChamferBox
                ' Folds into the first quadrant relative to the corner, then swaps the coordinates
                ' so the chamfer is handled from one side; p(2) sets the chamfer size.
                point = Vector2.Abs(point) - New Vector2(p(0), p(1))
                If point.Y > point.X Then point = New Vector2(point.Y, point.X)
                point.Y += p(2)
                If point.Y < 0.0! AndAlso point.Y + point.X * (-0.41421354!) < 0.0! Then Return point.X
                If point.X < point.Y Then Return (point.X + point.Y) * 0.70710677! ' sqrt(0.5)
                Return point.Length()
            Case SceneNode.PrimitiveType.ExtrudedIsoscelesTriangle
                point.X = MathF.Abs(point.X)
                Dim par = New Vector2(p(0), p(1))
                Dim parA = point - par * Math.Clamp(Vector2.Dot(point, par) / Vector2.Dot(par, par), 0.0!, 1.0!)
                ' parA measures from the slanted side running from the origin to par, parB from
                ' the edge at height par.Y, and parS flips the sign test when the height is
                ' negative.
                Dim parB = point - par * New Vector2(Math.Clamp(point.X / par.X, 0.0!, 1.0!), 1.0!)
                Dim parS = -MathF.Sign(par.Y)
                Dim parD = New Vector2(MathF.Min(Vector2.Dot(parA, parA), Vector2.Dot(parB, parB)),
                                       MathF.Min(parS * (point.X * par.Y - point.Y * par.X), parS * (point.Y - par.Y)))
                Return -MathF.Sqrt(parD.X) * MathF.Sign(parD.Y)
            Case SceneNode.PrimitiveType.ExtrudedPentagon
                Dim e0 = New Vector2(-0.809017!, 0.58778524!)
                Dim e1 = New Vector2(0.809017!, 0.58778524!)
                point.X = MathF.Abs(point.X)
                point -= 2.0! * MathF.Min(Vector2.Dot(e0, point), 0.0!) * e0
                point -= 2.0! * MathF.Min(Vector2.Dot(e1, point), 0.0!) * e1
                point -= New Vector2(Math.Clamp(point.X, -p(0) * 0.72654253!, p(0) * 0.72654253!), p(0))
                Return point.Length() * MathF.Sign(point.Y)
            Case SceneNode.PrimitiveType.ExtrudedOctagon
                Dim k1 = New Vector2(-0.9238795!, 0.38268343!)
                Dim k2 = New Vector2(0.9238795!, 0.38268343!)
                point = Vector2.Abs(point)
                point -= 2.0! * MathF.Min(Vector2.Dot(k1, point), 0.0!) * k1
                point -= 2.0! * MathF.Min(Vector2.Dot(k2, point), 0.0!) * k2
                point -= New Vector2(Math.Clamp(point.X, -0.41421357! * p(0), 0.41421357! * p(0)), p(0))
                Return point.Length() * MathF.Sign(point.Y)
            Case SceneNode.PrimitiveType.ExtrudedPie
                point.X = MathF.Abs(point.X)
                ' pw is the unit direction of the opening's edge, p(0) radians from +Y; p(1) is
                ' the radius.
                Dim pw = New Vector2(MathF.Sin(p(0)), MathF.Cos(p(0)))
                Dim arcDistance = point.Length() - p(1)
                Dim fromEdge = point - pw * Math.Clamp(Vector2.Dot(point, pw), 0.0!, p(1))
                Dim edgeDistance = fromEdge.Length() * MathF.Sign(pw.Y * point.X - pw.X * point.Y)
                ' Intersects the disk with the wedge by taking the larger of the two distances.
                Return MathF.Max(arcDistance, edgeDistance)
            Case SceneNode.PrimitiveType.ExtrudedCutDisk
                ' Requires |p(1)| <= p(0); otherwise the square root is NaN. halfChord is the half
                ' width of the cut line at height p(1).
                Dim radius = p(0), cutHeight = p(1), halfChord = MathF.Sqrt(radius * radius - cutHeight * cutHeight)
                point.X = MathF.Abs(point.X)
                ' k < 0 marks points nearest the round part, and otherwise the nearest feature is
                ' the flat cut or its corner.
                Dim k = MathF.Max((cutHeight - radius) * point.X * point.X + halfChord * halfChord * (cutHeight + radius - 2.0! * point.Y), cutHeight * point.X - halfChord * point.Y)
                If k < 0.0! Then Return point.Length() - radius
                If point.X < halfChord Then Return cutHeight - point.Y
                Return (point - New Vector2(halfChord, cutHeight)).Length()
            Case SceneNode.PrimitiveType.ExtrudedArc
                point.X = MathF.Abs(point.X)
                ' Outside the opening, p(0) radians from +Y, the nearest point is the arc's end;
                ' inside it the ring distance applies, and p(2) thickens both.
                Dim c = New Vector2(MathF.Sin(p(0)), MathF.Cos(p(0)))
                Return If(c.Y * point.X > c.X * point.Y, (point - c * p(1)).Length(), MathF.Abs(point.Length() - p(1))) - p(2)
            Case SceneNode.PrimitiveType.ExtrudedRoundedX
                point = Vector2.Abs(point)
                ' Clamps the diagonal reach to p(0), so each arm ends at length p(0) and is
                ' rounded by p(1).
                Dim reach = MathF.Min(point.X + point.Y, p(0)) * 0.5!
                Return (point - New Vector2(reach)).Length() - p(1)
            Case SceneNode.PrimitiveType.ExtrudedHeart
                point.X = MathF.Abs(point.X)
                ' Reads no entry of p, so the heart has a fixed size; above the diagonal the
                ' nearest feature is a lobe's circle.
                If point.Y + point.X > 1.0! Then Return (point - New Vector2(0.25!, 0.75!)).Length() - 0.35355338!
                Dim toTop = Vector2.Dot(point - New Vector2(0.0!, 1.0!), point - New Vector2(0.0!, 1.0!))
                Dim toDiagonal = point - New Vector2(0.5! * MathF.Max(point.X + point.Y, 0.0!))
                Dim diagonalSquared = Vector2.Dot(toDiagonal, toDiagonal)
                ' Below the diagonal the nearer of the bottom tip and the diagonal edge decides,
                ' signed by which side of X = Y the point lies.
                Return MathF.Sqrt(MathF.Min(toTop, diagonalSquared)) * MathF.Sign(point.X - point.Y)
            Case SceneNode.PrimitiveType.ExtrudedRhombus
                point = Vector2.Abs(point)
                Dim rh = New Vector2(p(0), -p(1))
                ' Projects onto the edge from (p(0), 0) to (0, p(1)), clamped to that segment.
                Dim rhT = Math.Clamp((Vector2.Dot(rh, point) + rh.Y * rh.Y) / Vector2.Dot(rh, rh), 0.0!, 1.0!)
                point -= New Vector2(rh.X * rhT, rh.Y * (rhT - 1.0!))
                ' The offset from the edge's nearest point, taken along the edge's outward normal,
                ' marks inside the rhombus.
                Return point.Length() * MathF.Sign(point.X * p(1) + point.Y * p(0))
            Case SceneNode.PrimitiveType.ExtrudedHexagram
                point = Vector2.Abs(point)
                Dim k1 = New Vector2(-0.5!, 0.8660254!)
                Dim k2 = New Vector2(0.8660254!, -0.5!)
                point -= 2.0! * MathF.Min(Vector2.Dot(k1, point), 0.0!) * k1
                point -= 2.0! * MathF.Min(Vector2.Dot(k2, point), 0.0!) * k2
                ' After the two folds the edge is clamped to a fixed span scaled by p(0) at height
                ' p(0).
                point -= New Vector2(Math.Clamp(point.X, p(0) * 0.57735026!, p(0) * 1.7320508!), p(0))
                Return point.Length() * MathF.Sign(point.Y)
            Case SceneNode.PrimitiveType.ExtrudedVesica
                point = Vector2.Abs(point)
                ' vd places the arc centres at (0, -vd) with radius vd + p(1), so each arc passes
                ' through the tip at (p(0), 0).
                Dim vd = 0.5! * (p(0) * p(0) - p(1) * p(1)) / p(1)
                ' Points beyond the line through the tip and centre are nearest the tip itself.
                If p(0) * point.Y < vd * (point.X - p(0)) Then Return (point - New Vector2(p(0), 0.0!)).Length()
                Return (point - New Vector2(0.0!, -vd)).Length() - vd - p(1)
            Case SceneNode.PrimitiveType.ExtrudedMoon
                point.Y = MathF.Abs(point.Y)
                Dim md = p(0), ra = p(1), rb = p(2)
                ' (ma, mb) is where the outer circle of radius p(1) meets the cut circle of radius
                ' p(2) centred at (p(0), 0); the Max inside the root keeps it real when the
                ' circles miss.
                Dim ma = (ra * ra - rb * rb + md * md) / (2.0! * md)
                Dim mb = MathF.Sqrt(MathF.Max(ra * ra - ma * ma, 0.0!))
                ' Points in the cone toward that meeting point are nearest the horn tip; the rest
                ' subtract the cut circle from the disk.
                If md * (point.X * mb - point.Y * ma) > md * md * MathF.Max(mb - point.Y, 0.0!) Then Return (point - New Vector2(ma, mb)).Length()
                Return MathF.Max(point.Length() - ra, rb - (point - New Vector2(md, 0.0!)).Length())
            Case SceneNode.PrimitiveType.ExtrudedParallelogram
                Dim skew = New Vector2(p(2), p(1))
                ' Point symmetry lets the lower half mirror to the upper one, with p(0) the half
                ' width, p(1) the half height and p(2) the skew.
                If point.Y < 0.0! Then point = -point
                Dim w = point - skew
                w.X -= Math.Clamp(w.X, -p(0), p(0))
                Dim nearest = w.LengthSquared()
                Dim inside = -w.Y
                ' side records which side of the slanted edge the point lies on, so the second
                ' mirror tests the matching edge.
                Dim side = point.X * skew.Y - point.Y * skew.X
                If side < 0.0! Then point = -point
                Dim v = point - New Vector2(p(0), 0.0!)
                v -= skew * Math.Clamp(Vector2.Dot(v, skew) / skew.LengthSquared(), -1.0!, 1.0!)
                Dim nearestBoth = MathF.Min(nearest, v.LengthSquared())
                inside = MathF.Min(inside, p(0) * p(1) - MathF.Abs(side))
                ' Takes the nearer of the top edge and the slanted edge; inside stays positive
                ' only when the point is inside both.
                Return MathF.Sqrt(nearestBoth) * MathF.Sign(-inside)
            Case SceneNode.PrimitiveType.ExtrudedUnevenCapsule
                point.X = MathF.Abs(point.X)
                ' slope is the sine of the taper between the bottom circle, radius p(0) at the
                ' origin, and the top circle, radius p(1) at height p(2): 1, 0.5 and 2 give 0.25,
                ' and rise is then about 0.968.
                Dim slope = (p(0) - p(1)) / p(2)
                Dim rise = MathF.Sqrt(MathF.Max(0.0!, 1.0! - slope * slope))
                Dim k = Vector2.Dot(point, New Vector2(-slope, rise))
                ' k below 0 lies behind the bottom circle's tangent point, above rise * p(2) past
                ' the top one; between them the straight tangent side applies.
                If k < 0.0! Then Return point.Length() - p(0)
                If k > rise * p(2) Then Return (point - New Vector2(0.0!, p(2))).Length() - p(1)
                Return Vector2.Dot(point, New Vector2(rise, slope)) - p(0)
            Case SceneNode.PrimitiveType.ExtrudedPentagram
                Dim v1 = New Vector2(0.809017!, -0.58778524!)
                Dim v2 = New Vector2(-0.809017!, -0.58778524!)
                Dim v3 = New Vector2(0.309017!, -0.95105654!)
                point.X = MathF.Abs(point.X)
                ' Two mirrors fold the star into one arm, and the second Abs folds that arm about
                ' its own axis, leaving the tip at height p(0).
                point -= 2.0! * MathF.Max(Vector2.Dot(v1, point), 0.0!) * v1
                point -= 2.0! * MathF.Max(Vector2.Dot(v2, point), 0.0!) * v2
                point.X = MathF.Abs(point.X)
                point.Y -= p(0)
                Dim offset = point - v3 * Math.Clamp(Vector2.Dot(point, v3), 0.0!, 0.72654253! * p(0))
                ' Measures against the arm edge leaving the tip along v3, signed by the side of
                ' that edge.
                Return offset.Length() * MathF.Sign(point.Y * v3.X - point.X * v3.Y)
            Case SceneNode.PrimitiveType.ExtrudedTunnel
                ' Flips Y so the rounded end, radius p(0), sits on original Y above 0 and the
                ' straight walls run down to -p(1).
                point = New Vector2(MathF.Abs(point.X), -point.Y)
                Dim q = point - New Vector2(p(0), p(1))
                Dim d1 = New Vector2(MathF.Max(q.X, 0.0!), q.Y).LengthSquared()
                ' In the rounded part the horizontal term becomes the circle distance.
                If point.Y <= 0.0! Then q.X = point.Length() - p(0)
                Dim d2 = New Vector2(q.X, MathF.Max(q.Y, 0.0!)).LengthSquared()
                ' Negative only when the point is inside on both axes.
                Return MathF.Sqrt(MathF.Min(d1, d2)) * If(MathF.Max(q.X, q.Y) < 0.0!, -1.0!, 1.0!)
            Case Else
                ' Any kind without a case reaches here, including ones the low-bit mask maps to no
                ' label.
                Throw New NotSupportedException(String.Format("Unsupported planar profile {0}.", kind))
        End Select
    End Function

    Private Function Box2D(point As Vector2, halfExtents As Vector2) As Single
        Dim d = Vector2.Abs(point) - halfExtents
        ' Outside, the Euclidean distance to the nearest corner or face; inside, the negative
        ' smallest gap to a face: point (2, 0.5) against half extents (1, 1) gives d = (1, -0.5)
        ' and a distance of 1.
        Return Vector2.Max(d, Vector2.Zero).Length() + MathF.Min(MathF.Max(d.X, d.Y), 0.0!)
    End Function

    ''' <summary>The distance of the solid built from profile <paramref name="kind"/>: revolved about Y at the radius given by the last
    ''' parameter, opened to <paramref name="angleDegrees"/>, or extruded along Z to plus and minus the last parameter.</summary>
    Public Function ProfileSolidDistance(kind As SceneNode.PrimitiveType, point As Vector3, p As Single(), Optional angleDegrees As Single = 360.0!) As Single
        ' Smooth custom outlines are flattened once here, so the last entry below is read from the
        ' flattened array.
        If PrimitiveCatalog.IsCustom(kind) AndAlso CustomProfile.IsSmooth(p) Then
            p = CustomProfile.Flatten(p, PrimitiveCatalog.IsRevolution(kind))
        End If
        Dim extent = p(p.Length - 1)
        If PrimitiveCatalog.IsRevolution(kind) Then
            ' Measures radially from the Y axis less the last parameter, so the profile's origin
            ' sweeps a circle of that radius.
            Dim radial = New Vector2(New Vector2(point.X, point.Z).Length() - extent, point.Y)
            Dim full = If(PrimitiveCatalog.IsCustom(kind), CustomProfile.Distance(radial, p, extent), ProfileDistance(kind, radial, p))
            ' A full turn needs no caps.
            If angleDegrees >= 360.0! Then Return full
            Dim halfAngle = angleDegrees * 0.008726646! ' half the angle, in radians
            ' The opening is centred on +X and symmetric in Z, so the point's Z sign picks the
            ' nearer cap plane.
            Dim edgeAngle = If(point.Z < 0.0!, -halfAngle, halfAngle)
            ' Rotates into the cap plane's frame: along runs in that plane and across is the
            ' distance off it.
            Dim along = point.X * MathF.Cos(edgeAngle) + point.Z * MathF.Sin(edgeAngle)
            Dim across = -point.X * MathF.Sin(edgeAngle) + point.Z * MathF.Cos(edgeAngle)
            Dim capProfile = ProfileDistance(kind, New Vector2(along - extent, point.Y), p)
            ' The flat cap face: the distance off the plane, combined with how far the point lies
            ' outside the profile in that plane.
            Dim cap = New Vector2(across, MathF.Max(capProfile, 0.0!)).Length()
            ' Beyond the opening only the cap counts: 180 degrees gives a half angle of pi / 2,
            ' keeping X >= 0.
            If MathF.Abs(MathF.Atan2(point.Z, point.X)) > halfAngle Then Return cap
            ' Inside the opening the cap trims the full solid: outside points take the nearer of
            ' the two, inside points stay no deeper than the cap.
            Return If(full >= 0.0!, MathF.Min(full, cap), MathF.Max(full, -cap))
        End If
        Dim profile = ProfileDistance(kind, New Vector2(point.X, point.Y), p)
        Dim d = New Vector2(profile, MathF.Abs(point.Z) - extent)
        ' Intersects the profile with the slab |Z| <= extent using the box formula: profile -0.2
        ' at Z = 1.5 with extent 1 gives d = (-0.2, 0.5) and distance 0.5.
        Return Vector2.Max(d, Vector2.Zero).Length() + MathF.Min(MathF.Max(d.X, d.Y), 0.0!)
    End Function

End Module

End Namespace
