Imports System.Globalization
Imports System.Numerics
Imports System.Runtime.InteropServices
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Media.Media3D
Imports BradeZo.BradeZo.Utils.Math

Namespace Core.Scene.SceneGraph
''' <summary>
''' Packs, reads and validates the float payload of the text entity and
''' compiles it into a measured glyph grid. The payload holds the letter height,
''' the half-depth, the style flags, the alignment and the length of the family
''' name, followed by the family name and the text as UTF-16 code units.
''' </summary>
Public Module TextProfile

    ''' <summary>Characters the text may hold.</summary>
    Public Const MaxTextLength As Integer = 256

    ''' <summary>Characters the family name may hold.</summary>
    Public Const MaxFontLength As Integer = 64

    ''' <summary>Font used when the family name is empty.</summary>
    Public Const DefaultFont As String = "Arial"

    ' Compiled grids are shared between callers; the cache is cleared once it
    ' holds 32 entries.
    Private ReadOnly Cache As New Dictionary(Of String, CompiledText)
    Private ReadOnly Gate As New Object

#Region "Payload"

    ''' <summary>Packs equivalent text into the portable payload.</summary>
    ''' <param name="text">Text, stored as UTF-16 code units.</param>
    ''' <param name="font">Family name, stored as UTF-16 code units.</param>
    ''' <param name="size">Letter height in scene units.</param>
    ''' <param name="halfDepth">Extrusion half-depth in scene units.</param>
    ''' <param name="bold">Bold style.</param>
    ''' <param name="italic">Italic style.</param>
    ''' <param name="alignment">Horizontal alignment: 0 left, 1 center, 2 right.</param>
    Public Function Pack(text As String, font As String, size As Single, halfDepth As Single,
                         Optional bold As Boolean = False, Optional italic As Boolean = False,
                         Optional alignment As Integer = 1) As Single()
        text = If(text, "")
        font = If(font, "")
        ' Layout: height, half-depth, flags (bold 1 plus italic 2), alignment, family-name length,
        ' then the name and the text. Defaults() packs 5 + 5 + 4 = 14 floats.
        Dim payload As New List(Of Single) From {size, halfDepth, If(bold, 1.0F, 0.0F) + If(italic, 2.0F, 0.0F), alignment, font.Length}
        For Each character As Char In font
            ' A UTF-16 code unit is at most 65535, which a Single holds exactly. A surrogate pair
            ' takes two entries.
            payload.Add(AscW(character))
        Next
        For Each character As Char In text
            payload.Add(AscW(character))
        Next
        Return payload.ToArray
    End Function

    ''' <summary>The canonical text of a new text entity: the one place its
    ''' creation values are named.</summary>
    Public Function Defaults() As Single()
        Return Pack("Text", DefaultFont, 1, 0.15F)
    End Function

    ''' <summary>Letter height in scene units.</summary>
    Public Function GetSize(p As Single()) As Single
        Return p(0)
    End Function
    ''' <summary>Extrusion half-depth in scene units.</summary>
    Public Function GetHalfDepth(p As Single()) As Single
        Return p(1)
    End Function
    ''' <summary>Whether the glyphs are bold.</summary>
    Public Function IsBold(p As Single()) As Boolean
        ' The flags are a sum, so 3 means both bold and italic.
        Return (CInt(p(2)) And 1) <> 0
    End Function
    ''' <summary>Whether the glyphs are italic.</summary>
    Public Function IsItalic(p As Single()) As Boolean
        Return (CInt(p(2)) And 2) <> 0
    End Function
    ''' <summary>Horizontal alignment: 0 left, 1 center, 2 right.</summary>
    Public Function GetAlignment(p As Single()) As Integer
        Return CInt(p(3))
    End Function
    ''' <summary>Family name stored in the payload.</summary>
    Public Function GetFont(p As Single()) As String
        Return Characters(p, 5, CInt(p(4)))
    End Function
    ''' <summary>Text stored in the payload.</summary>
    Public Function GetText(p As Single()) As String
        ' The text starts after the five header floats and the family name.
        Dim start As Integer = 5 + CInt(p(4))
        Return Characters(p, start, p.Length - start)
    End Function

    Private Function Characters(p As Single(), start As Integer, count As Integer) As String
        ' A count of zero gives an empty buffer and an empty string.
        Dim buffer(count - 1) As Char
        For index = 0 To count - 1
            buffer(index) = ChrW(CInt(p(start + index)))
        Next
        Return New String(buffer)
    End Function

    ''' <summary>
    ''' This rejects NaN, infinities and fractions before any CInt sees them.
    ''' </summary>
    Private Function IsWhole(value As Single, low As Integer, high As Integer) As Boolean
        Return Single.IsFinite(value) AndAlso value = MathF.Round(value) AndAlso value >= low AndAlso value <= high
    End Function

    ''' <summary>States why the payload cannot be compiled, or Nothing when it can.</summary>
    Public Function ValidationError(p As Single()) As String
        ' The finiteness check must come first, because the later CInt calls throw on NaN. Six
        ' floats is the header plus at least one text character.
        If p Is Nothing OrElse p.Length < 6 OrElse p.Any(Function(v) Not Single.IsFinite(v)) Then Return "Incorrect or nonfinite text parameters."
        If p(0) <= 0 OrElse p(0) > 1000000.0F Then Return "Letter height must be positive and at most one million scene units."
        If p(1) <= 0 OrElse p(1) > 1000000.0F Then Return "Half depth must be positive and at most one million scene units."
        If Not IsWhole(p(2), 0, 3) OrElse Not IsWhole(p(3), 0, 2) Then Return "Invalid text style or alignment."
        ' Having at least one element beyond the family name is what makes the text nonempty.
        If Not IsWhole(p(4), 0, MaxFontLength) OrElse 5 + CInt(p(4)) >= p.Length Then Return "Invalid font name or empty text."
        For index = 5 To p.Length - 1
            ' Zero is refused, so no character in the stored text is NUL.
            If Not IsWhole(p(index), 1, 65535) Then Return "Invalid character in the text."
        Next
        ' The limit counts code units, so a surrogate pair uses two of the 256.
        If p.Length - 5 - CInt(p(4)) > MaxTextLength Then Return $"Text may have at most {MaxTextLength} characters."
        ' The rules above cannot catch layout failures, such as text with no visible glyphs, so
        ' only compiling reveals them. Compiling here also fills the cache. Other exception types
        ' still propagate.
        Try
            Compile(p)
        Catch ex As Exception When TypeOf ex Is ArgumentException OrElse TypeOf ex Is InvalidOperationException
            Return ex.Message
        End Try
        Return Nothing
    End Function

    Public Function Compile(p As Single()) As CompiledText
        ' Round-trip invariant formatting keeps distinct payloads on distinct keys. It also keeps
        ' a comma decimal separator from merging with the join commas.
        Dim key As String = String.Join(",", p.Select(Function(v) v.ToString("R", CultureInfo.InvariantCulture)))
        ' The lock is held while compiling, so concurrent callers wait even for other payloads.
        SyncLock Gate
            Dim value As CompiledText = Nothing
            If Cache.TryGetValue(key, value) Then Return value
            Dim edges As (Vector2, Vector2)() = Outline(GetText(p), GetFont(p), p(0), IsBold(p), IsItalic(p), GetAlignment(p))
            If edges.Length = 0 Then Throw New ArgumentException("The text has no visible characters.")
            Dim glyphs As New CompiledText(edges, p(0), p(1))
            ' The whole cache is dropped instead of evicting one entry. Grids already returned
            ' stay usable by their holders.
            If Cache.Count >= 32 Then Cache.Clear()
            Cache(key) = glyphs
            Return glyphs
        End SyncLock
    End Function

#End Region

#Region "Outline"

    ''' <summary>
    ''' Recovers the straight segments of the glyphs of the text, Y up, scaled so
    ''' the letter height equals <paramref name="size"/> and centred on their
    ''' common bounding-box centre. Zero-length edges are dropped.
    ''' </summary>
    Friend Function Outline(text As String, font As String, size As Single, bold As Boolean,
                            italic As Boolean, alignment As Integer) As (Vector2, Vector2)()
        ' Glyphs are laid out at an em size of 100 and scaled down. At size 2, one layout unit
        ' becomes 0.02 scene units.
        Dim Scale As Single = size / 100.0F
        Dim typeface As New Typeface(New FontFamily(If(String.IsNullOrWhiteSpace(font), DefaultFont, font)),
                                     If(italic, FontStyles.Italic, FontStyles.Normal),
                                     If(bold, FontWeights.Bold, FontWeights.Normal), FontStretches.Normal)
        Dim formatted As New FormattedText(text, CultureInfo.InvariantCulture, FlowDirection.LeftToRight,
                                           typeface, 100, Brushes.Black, 1)
        Dim placement As TextAlignment
        Select Case alignment
            Case 2 : placement = TextAlignment.Right
            Case 0 : placement = TextAlignment.Left
            Case Else : placement = TextAlignment.Center
        End Select
        formatted.TextAlignment = placement
        ' The tolerance is in layout units, so at size 1 the chords deviate at most 0.0005 scene
        ' units from the curves.
        Dim geometry As PathGeometry = formatted.BuildGeometry(New Point()).GetFlattenedPathGeometry(0.05, ToleranceType.Absolute)
        Dim segments As New List(Of (Vector2, Vector2))
        ' WPF's Y axis points down, so Y is negated to make the outline Y up.
        Dim project As Func(Of Point, Vector2) = Function(point As Point) New Vector2(CSng(point.X) * Scale, -CSng(point.Y) * Scale)
        For Each figure As PathFigure In geometry.Figures
            Dim start As Vector2 = project(figure.StartPoint)
            Dim at As Vector2 = start
            For Each segment As PathSegment In figure.Segments
                Dim rest As IEnumerable(Of Point)
                If TypeOf segment Is PolyLineSegment Then
                    rest = CType(segment, PolyLineSegment).Points
                ElseIf TypeOf segment Is LineSegment Then
                    rest = {DirectCast(segment, LineSegment).Point}
                Else
                    ' Flattening leaves only line segments, so any other segment kind is skipped.
                    Continue For
                End If
                For Each vertex As Point In rest
                    Dim to_ As Vector2 = project(vertex)
                    ' Zero-length edges would add nothing to the distance and nothing to the
                    ' winding, so they are dropped.
                    If to_ <> at Then segments.Add((at, to_))
                    at = to_
                Next
            Next
            ' Each figure is closed back to its start whether or not it was marked closed, which
            ' the winding count needs.
            If at <> start Then segments.Add((at, start))
        Next
        If segments.Count = 0 Then Return Array.Empty(Of (Vector2, Vector2))()
        Dim low, high As Vector2
        low = New Vector2(Single.MaxValue)
        high = New Vector2(Single.MinValue)
        For Each segment As (Vector2, Vector2) In segments
            low = Vector2.Min(low, Vector2.Min(segment.Item1, segment.Item2))
            high = Vector2.Max(high, Vector2.Max(segment.Item1, segment.Item2))
        Next
        ' Centring moves the whole result, so alignment only shifts lines relative to one another.
        Dim center As Vector2 = (low + high) * 0.5F
        Return segments.Select(Function(e) (e.Item1 - center, e.Item2 - center)).ToArray
    End Function

#End Region

End Module

''' <summary>
''' The measured grid of the text: the distance to the recovered glyph outline,
''' negative where the winding number of the outline is nonzero. The extruded
''' solid takes its distance in closed form from the grid and the half-depth.
''' </summary>
Public NotInheritable Class CompiledText

    ''' <summary>Grid cells per letter height.</summary>
    Public Const CellsPerEm As Integer = 64

    ''' <summary>Largest grid side, in cells.</summary>
    Public Const MaxSide As Integer = 1024

    Public Const Band As Integer = 3

    ''' <summary>Side of a square atlas tile, in texels.</summary>
    Public Const TileSide As Integer = 64

    ''' <summary>Extrusion half-depth in scene units.</summary>
    Public ReadOnly HalfDepth As Single
    ''' <summary>Scene position of the lower-left grid sample.</summary>
    Public ReadOnly Origin As Vector2
    ''' <summary>Scene units spanned by one cell.</summary>
    Public ReadOnly Cell As Single
    ''' <summary>Grid columns.</summary>
    Public ReadOnly Width As Integer
    ''' <summary>Grid rows.</summary>
    Public ReadOnly Height As Integer
    ''' <summary>Corners, in scene units, of the outline bounding box.</summary>
    Public ReadOnly Low As Vector2
    Public ReadOnly High As Vector2
    ''' <summary>Row-major signed distances; inside samples are negative.</summary>
    Public ReadOnly Values As Single()
    ''' <summary>Number of straight segments the grid was measured against.</summary>
    Public ReadOnly EdgeCount As Integer

    Friend Sub New(edges As (Vector2, Vector2)(), size As Single, halfDepth As Single)
        Me.HalfDepth = halfDepth
        EdgeCount = edges.Length
        Low = New Vector2(Single.MaxValue)
        High = New Vector2(Single.MinValue)
        For Each edge As (Vector2, Vector2) In edges
            Low = Vector2.Min(Low, Vector2.Min(edge.Item1, edge.Item2))
            High = Vector2.Max(High, Vector2.Max(edge.Item1, edge.Item2))
        Next
        ' A margin of a quarter letter height on each side gives the field room outside the
        ' glyphs.
        Dim margin As Single = 0.25F * size
        Dim span As Vector2 = High - Low + New Vector2(2 * margin)
        Dim cell As Single = size / CellsPerEm
        ' The cell grows when needed so the longer side stays within MaxSide samples. For size 1
        ' and a 10 by 1 outline, the span is 10.5 by 1.5, the cell is 1/64, and the grid is 673 by
        ' 97.
        cell = MathF.Max(cell, MathF.Max(span.X, span.Y) / (MaxSide - 1))
        Me.Cell = cell
        ' The span is at least half the letter height, so Width and Height are at least 2, which
        ' Grid needs.
        Width = CInt(MathF.Ceiling(span.X / cell)) + 1
        Height = CInt(MathF.Ceiling(span.Y / cell)) + 1
        ' Rounding up can make the grid larger than the span, so it is centred on the bounding-box
        ' centre.
        Origin = (Low + High) * 0.5F - New Vector2((Width - 1) * cell, (Height - 1) * cell) * 0.5F
        Values = Measure(edges)
    End Sub

    ''' <summary>Bounding box of the outline, Z spanning the half-depth.</summary>
    Public ReadOnly Property Bounds As BoundingBox
        Get
            Return New BoundingBox(New Vector3(Low, -HalfDepth), New Vector3(High, HalfDepth))
        End Get
    End Property

#Region "Distance fields"

    ''' <summary>Signed distance to the recovered glyph outline at a scene coordinate.</summary>
    Public Function Distance(point As Vector2) As Single
        Dim at As Vector2 = (point - Origin) / Cell
        If at.X >= 0 AndAlso at.Y >= 0 AndAlso at.X <= Width - 1 AndAlso at.Y <= Height - 1 Then Return Grid(at)
        ' Outside the grid the query clamps to the nearest border sample and
        ' takes the larger of the box distance and a Lipschitz bound.
        Dim clamped As Vector2 = Vector2.Clamp(at, Vector2.Zero, New Vector2(Width - 1, Height - 1))
        ' The outline lies inside the box, so the box distance is a lower bound. Moving away from
        ' the clamped sample changes the distance by at most that length.
        Return MathF.Max(Vector2.Max(Vector2.Max(Low - point, point - High), Vector2.Zero).Length,
                         Grid(clamped) - Vector2.Distance(at, clamped) * Cell)
    End Function

    Private Function Grid(at As Vector2) As Single
        Dim column As Integer = CInt(MathF.Floor(at.X))
        Dim row As Integer = CInt(MathF.Floor(at.Y))
        ' A sample on the last column or row uses the previous cell with a weight of 1, so index +
        ' Width + 1 stays in range.
        column = Math.Min(column, Width - 2)
        row = Math.Min(row, Height - 2)
        Dim tx As Single = at.X - column
        Dim ty As Single = at.Y - row
        Dim index As Integer = row * Width + column
        Return (Values(index) * (1 - tx) + Values(index + 1) * tx) * (1 - ty) +
               (Values(index + Width) * (1 - tx) + Values(index + Width + 1) * tx) * ty
    End Function

    ''' <summary>Exact distance to the swept glyph body at a 3D point.</summary>
    Public Function Distance(point As Vector3) As Single
        Dim distances As New Vector2(Distance(New Vector2(point.X, point.Y)), MathF.Abs(point.Z) - HalfDepth)
        ' The X component is the 2D distance and the Y component is the distance to the Z slab.
        ' Outside both, they combine as a length; otherwise the larger of the two applies.
        Return Vector2.Max(distances, Vector2.Zero).Length + MathF.Min(MathF.Max(distances.X, distances.Y), 0)
    End Function

#End Region

#Region "Atlas"

    ''' <summary>Number of atlas tiles across and down; neighbouring tiles share one sample.</summary>
    Public ReadOnly Property TilesAcross As Integer
        Get
            ' Tiles step by 63 samples because neighbours share one. A width of 673 needs 671 \ 63
            ' + 1 = 11 tiles.
            Return (Width - 2) \ (TileSide - 1) + 1
        End Get
    End Property

    Public ReadOnly Property TilesDown As Integer
        Get
            Return (Height - 2) \ (TileSide - 1) + 1
        End Get
    End Property

    ''' <summary>Texture image of one atlas tile, repeating the edge cells beyond the grid.</summary>
    Public Function Tile(across As Integer, down As Integer) As Single()
        Dim texels(TileSide * TileSide - 1) As Single
        For row = 0 To TileSide - 1
            ' Rows and columns past the grid repeat the last sample.
            Dim y As Integer = Math.Min(down * (TileSide - 1) + row, Height - 1)
            For column = 0 To TileSide - 1
                Dim x As Integer = Math.Min(across * (TileSide - 1) + column, Width - 1)
                texels(row * TileSide + column) = Values(y * Width + x)
            Next
        Next
        Return texels
    End Function

#End Region

#Region "Measurement"

    Private Function Measure(edges As (Vector2, Vector2)()) As Single()
        Dim gridWidth As Integer = Width
        Dim gridHeight As Integer = Height
        Dim cellSize As Single = Cell
        Dim gridOrigin As Vector2 = Origin
        Dim count As Integer = gridWidth * gridHeight
        Dim distanceSquared(count - 1), signs(count - 1) As Single
        Dim nearestEdge(count - 1) As Integer
        ' Only samples within three cells of an edge's extent are measured directly. The rest
        ' start at infinity with no edge.
        Dim reach As Single = Band * cellSize
        ' Each row writes only its own indices, so the rows need no locking.
        Parallel.For(0, gridHeight,
        Sub(j)
            Dim y As Single = gridOrigin.Y + j * cellSize
            For i = 0 To gridWidth - 1
                distanceSquared(j * gridWidth + i) = Single.PositiveInfinity
                nearestEdge(j * gridWidth + i) = -1
            Next
            For e = 0 To edges.Length - 1
                Dim edge As (Vector2, Vector2) = edges(e)
                If y < MathF.Min(edge.Item1.Y, edge.Item2.Y) - reach OrElse
                   y > MathF.Max(edge.Item1.Y, edge.Item2.Y) + reach Then Continue For
                For i = Math.Max(0, CInt(MathF.Floor((MathF.Min(edge.Item1.X, edge.Item2.X) - reach - gridOrigin.X) / cellSize))) To _
                        Math.Min(gridWidth - 1, CInt(MathF.Ceiling((MathF.Max(edge.Item1.X, edge.Item2.X) + reach - gridOrigin.X) / cellSize)))
                    Dim d2 As Single = EdgeSquared(New Vector2(gridOrigin.X + i * cellSize, y), edge)
                    If d2 < distanceSquared(j * gridWidth + i) Then
                        distanceSquared(j * gridWidth + i) = d2
                        nearestEdge(j * gridWidth + i) = e
                    End If
                Next
            Next
        End Sub)
        ' Propagates the nearest edge between neighbouring samples, alternating
        ' the sweep direction.
        For pass = 0 To 3
            ' Even passes sweep forward and odd passes sweep backward. A backward pass reaches the
            ' border rows, which lie farther than the reach from every edge.
            Dim fwd As Boolean = (pass And 1) = 0
            Dim dStep As Integer = If(fwd, 1, -1)
            Dim j0 As Integer = If(fwd, 0, gridHeight - 1)
            Dim j1 As Integer = If(fwd, gridHeight, -1)
            Dim i0 As Integer = If(fwd, 0, gridWidth - 1)
            Dim i1 As Integer = If(fwd, gridWidth, -1)
            For j As Integer = j0 To j1 - dStep Step dStep
                For i As Integer = i0 To i1 - dStep Step dStep
                    Dim index As Integer = j * gridWidth + i
                    Dim at As New Vector2(gridOrigin.X + i * cellSize, gridOrigin.Y + j * cellSize)
                    For which = 0 To 3
                        ' The neighbours are the previous sample in the row and the three samples
                        ' of the previous row, mirrored when sweeping backward.
                        Dim di As Integer = If(which = 0, -1, which - 2)
                        Dim dj As Integer = If(which = 0, 0, -1)
                        Dim a As Integer = i + di * dStep, b As Integer = j + dj * dStep
                        If a >= 0 AndAlso b >= 0 AndAlso a < gridWidth AndAlso b < gridHeight Then
                            Dim from As Integer = nearestEdge(b * gridWidth + a)
                            If from >= 0 AndAlso from <> nearestEdge(index) Then
                                ' A sample may end up holding an edge that is not the nearest one.
                                ' Its stored distance is always the exact distance to the edge it
                                ' holds.
                                Dim d2 As Single = EdgeSquared(at, edges(from))
                                If d2 < distanceSquared(index) Then
                                    distanceSquared(index) = d2
                                    nearestEdge(index) = from
                                End If
                            End If
                        End If
                    Next
                Next
            Next
        Next
        ' Sign from the winding number of the edge crossings left of each
        ' sample, each edge taken half-open in Y.
        Parallel.For(0, gridHeight,
        Sub(j)
            Dim y As Single = gridOrigin.Y + j * cellSize
            Dim crossings As New List(Of (Single, Integer))
            For Each edge As (Vector2, Vector2) In edges
                ' The half-open test counts a vertex shared by two edges once and never counts
                ' horizontal edges. This also keeps the division below away from zero.
                If (edge.Item1.Y <= y AndAlso edge.Item2.Y > y) OrElse
                   (edge.Item2.Y <= y AndAlso edge.Item1.Y > y) Then
                    crossings.Add((edge.Item1.X + (y - edge.Item1.Y) * (edge.Item2.X - edge.Item1.X) / (edge.Item2.Y - edge.Item1.Y),
                                   If(edge.Item2.Y > edge.Item1.Y, 1, -1)))
                End If
            Next
            crossings.Sort(Function(a, b) a.Item1.CompareTo(b.Item1))
            Dim winding As Integer = 0, next_ As Integer = 0
            For i = 0 To gridWidth - 1
                Dim at As Single = gridOrigin.X + i * cellSize
                ' A crossing exactly at a sample is counted only from the next sample onward.
                While next_ < crossings.Count AndAlso crossings(next_).Item1 < at
                    winding += crossings(next_).Item2
                    next_ += 1
                End While
                Dim exact As Single = MathF.Sqrt(distanceSquared(j * gridWidth + i))
                ' Under the nonzero rule, overlapping contours still read as inside.
                signs(j * gridWidth + i) = If(winding <> 0, -exact, exact)
            Next
        End Sub)
        Return signs
    End Function

    Private Shared Function EdgeSquared(p As Vector2, e As (Vector2, Vector2)) As Single
        Dim d As Vector2 = e.Item2 - e.Item1
        Dim r As Vector2 = p - e.Item1
        ' A degenerate edge gives t = 0, which measures to its first endpoint.
        Dim t As Single = Math.Clamp(Vector2.Dot(r, d) / MathF.Max(Vector2.Dot(d, d), 1.0E-20F), 0.0F, 1.0F)
        Return (r - d * t).LengthSquared
    End Function

#End Region

End Class

Public Class _NamespaceMarker
End Class
End Namespace
