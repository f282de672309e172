Imports System.Numerics

Namespace Core.Scene.SceneGraph

    ''' <summary>
    ''' A camera rail, whose path is built through its points as a smooth centripetal Catmull-Rom curve. Each point has a 
    ''' time at which the camera reaches it and a hold for which it stays there. The camera reaches the first point at 
    ''' <see cref="Start"/> and leaves the last one at <see cref="End"/>; before and after it rests at the ends.
    ''' </summary>
    Public NotInheritable Class CameraDolly
        Implements IEquatable(Of CameraDolly)

        ''' <summary>
        ''' How many points can a rail have at most.
        ''' </summary>
        Public Const MaxPoints As Integer = 256

        ''' <summary>
        ''' Samples per segment: _lengths holds segment count × 48 + 1 running distances, so 3
        ''' points give 97 entries; entry k is the distance at curve place k / 48.
        ''' </summary>
        Private Const Pieces As Integer = 48

        Private ReadOnly _points As Vector3()
        Private ReadOnly _lengths As Single()
        Private ReadOnly _times As Single()
        Private ReadOnly _holds As Single()
        Private ReadOnly _keyTimes As Single()
        Private ReadOnly _keyDistances As Single()
        Private ReadOnly _keySpeeds As Single()
        Public ReadOnly Ease As KeyEase

        ''' <param name="points">The points of the rail in order from the start.</param>
        ''' <param name="start">The time at which a camera reaches the first point on the rail.</param>
        ''' <param name="end">The time at which a camera reaches the last point on the rail.</param>
        ''' <param name="ease">How a camera moves on the rail between two points.</param>
        Public Sub New(points As IEnumerable(Of Vector3), start As Single, [end] As Single, Optional ease As KeyEase = KeyEase.Smooth)
            Me.New(points, Nothing, Nothing, ease, start, [end])
        End Sub

        Public Sub New(points As IEnumerable(Of Vector3), times As IEnumerable(Of Single), holds As IEnumerable(Of Single),
                       Optional ease As KeyEase = KeyEase.Smooth)
            ' Nothing becomes an empty array so this path never takes the simple branch; start and
            ' end are unused here.
            Me.New(points, If(times, Array.Empty(Of Single)()), If(holds, Array.Empty(Of Single)()), ease, 0, 0)
        End Sub

        Private Sub New(points As IEnumerable(Of Vector3), times As IEnumerable(Of Single), holds As IEnumerable(Of Single),
                        ease As KeyEase, start As Single, [end] As Single)
            _points = If(points, Array.Empty(Of Vector3)()).ToArray()
            Me.Ease = ease

            ' With fewer than two points there are no segments, _lengths is the single entry 0 and
            ' Length is 0.
            Dim segmentCount = Math.Max(_points.Length - 1, 0)
            _lengths = New Single(segmentCount * Pieces) {}
            Dim previous = If(_points.Length > 0, _points(0), Vector3.Zero)
            For i = 1 To segmentCount * Pieces
                ' Sums straight chords between samples, so Length is slightly below the true arc
                ' length on a curved segment.
                Dim sample = Curve(i / CSng(Pieces))
                _lengths(i) = _lengths(i - 1) + Vector3.Distance(previous, sample)
                previous = sample
            Next

            If times Is Nothing Then
                ' Simple constructor: the points are spread over the time by their distance along the rail. When the rail 
                ' has no length, the first point is reached at the start and all others at the end.
                _times = New Single(_points.Length - 1) {}
                For i = 0 To _points.Length - 1
                    ' Example: distances 0, 3 and 10 on a rail of length 10 with start 2 and end 7
                    ' give times 2, 3.5 and 7.
                    _times(i) = If(Length > 0, start + ([end] - start) * DistanceTo(i) / Length,
                                   If(i = 0, start, [end]))
                Next
                _holds = New Single(_points.Length - 1) {}
            Else
                ' The points of the array constructor have their own times and holds.
                _times = times.ToArray()
                _holds = holds.ToArray()
            End If

            ' The keys of the travel: each point once, plus the end of its hold if it has one.
            Dim keyTimes As New List(Of Single)()
            Dim keyDistances As New List(Of Single)()
            ' When the counts do not match no keys are built, so DistanceAt returns 0 for every
            ' time.
            If _times.Length = _points.Length AndAlso _holds.Length = _points.Length Then
                For i = 0 To _points.Length - 1
                    keyTimes.Add(_times(i))
                    keyDistances.Add(DistanceTo(i))
                    ' A hold adds a second key at the same distance, so the distance stays flat
                    ' through the hold.
                    If _holds(i) > 0 Then
                        keyTimes.Add(_times(i) + _holds(i))
                        keyDistances.Add(DistanceTo(i))
                    End If
                Next
            End If
            _keyTimes = keyTimes.ToArray()
            _keyDistances = keyDistances.ToArray()

            ' The speed at each inner key blends the speeds of its two neighbouring segments; it stays zero at the ends 
            ' and next to a segment without progress.
            Dim keyCount = _keyTimes.Length
            ' One entry per key, or one when there are none; first and last stay zero, so the
            ' cubic easing starts and stops at rest.
            _keySpeeds = New Single(Math.Max(keyCount - 1, 0)) {}
            For i = 1 To keyCount - 2
                Dim differenceA = _keyTimes(i) - _keyTimes(i - 1)
                Dim differenceB = _keyTimes(i + 1) - _keyTimes(i)
                If differenceA <= 0 OrElse differenceB <= 0 Then Continue For
                Dim speedA = (_keyDistances(i) - _keyDistances(i - 1)) / differenceA
                Dim speedB = (_keyDistances(i + 1) - _keyDistances(i)) / differenceB
                ' Zero where time or distance does not advance, as beside a hold, so motion
                ' flattens into the held point.
                If speedA <= 0 OrElse speedB <= 0 Then Continue For
                ' A weighted harmonic mean of the two speeds, so it lies between them. Example:
                ' gaps 1 and 1, speeds 2 and 4 give 6 / 2.25 ≈ 2.67.
                _keySpeeds(i) = 3 * (differenceA + differenceB) / ((2 * differenceB + differenceA) / speedA +
                                                                   (differenceB + 2 * differenceA) / speedB)
            Next
        End Sub

        ''' <summary>
        ''' The distance measured from the start point of the rail for the point.
        ''' </summary>
        Public Function DistanceTo(index As Integer) As Single
            If _points.Length < 2 Then Return 0
            ' Point i sits at curve place i, which is sample i × 48; out-of-range indexes are
            ' clamped to the ends.
            Return _lengths(Math.Clamp(index, 0, _points.Length - 1) * Pieces)
        End Function

        ''' <summary>
        ''' The times of each point as a copy. The order of time is identical to the order of the points.
        ''' </summary>
        Public Function Times() As Single()
            Return CType(_times.Clone(), Single())
        End Function

        ''' <summary>
        ''' The holds of each point as a copy. The order of holds is identical to the order of the points.
        ''' </summary>
        Public Function Holds() As Single()
            Return CType(_holds.Clone(), Single())
        End Function

        ''' <summary>
        ''' The time at which the camera reaches the start point of the rail.
        ''' </summary>
        Public ReadOnly Property Start As Single
            Get
                Return If(_times.Length <> 0, _times(0), 0)
            End Get
        End Property

        ''' <summary>
        ''' The time at which the camera leaves the end point of the rail.
        ''' </summary>
        Public ReadOnly Property [End] As Single
            Get
                Return If(_times.Length <> 0,
                          _times(_times.Length - 1) + If(_holds.Length = _times.Length, _holds(_holds.Length - 1), 0),
                          0)
            End Get
        End Property

        ''' <summary>
        ''' The points of the rail as a copy.
        ''' </summary>
        Public Function Points() As Vector3()
            Return CType(_points.Clone(), Vector3())
        End Function

        ''' <summary>
        ''' The number of points on the rail.
        ''' </summary>
        Public ReadOnly Property Count As Integer
            Get
                Return _points.Length
            End Get
        End Property

        ''' <summary>
        ''' The length of the rail.
        ''' </summary>
        Public ReadOnly Property Length As Single
            Get
                Return If(_lengths.Length <> 0, _lengths(_lengths.Length - 1), 0)
            End Get
        End Property

        ''' <summary>
        ''' A new rail, where all points have been moved by <paramref name="offset"/>.
        ''' </summary>
        Public Function Moved(offset As Vector3) As CameraDolly
            ' The array constructor keeps times and holds; moving leaves distances unchanged.
            Return New CameraDolly(_points.Select(Function(point) point + offset), _times, _holds, Ease)
        End Function

        ''' <summary>
        ''' The point of the smooth rail curve at the location given by <paramref name="place"/>. The value of the location 
        ''' is clamped between 0 and the number of points minus 1.
        ''' </summary>
        Public Function Curve(place As Single) As Vector3
            If _points.Length = 0 Then Return Vector3.Zero
            If _points.Length = 1 Then Return _points(0)

            place = Math.Clamp(place, 0, _points.Length - 1)

            ' The pyramid of Barry and Goldman with knot gaps of the square root of the distance between neighbouring 
            ' points. At the ends a phantom point continues the neighbouring segment in a straight line.
            Dim index = Math.Min(CInt(MathF.Floor(place)), _points.Length - 2)
            Dim fraction = place - index
            Dim p0 = _points(index)
            Dim p1 = _points(index + 1)
            ' p2 is the point before p0 and p3 the one after p1, not their order along the rail.
            ' Missing neighbours are mirrored: 2 × p0 − p1.
            Dim p2 = If(index > 0, _points(index - 1), 2 * p0 - p1)
            Dim p3 = If(index + 2 < _points.Length, _points(index + 2), 2 * p1 - p0)
            Dim time = Function(a As Vector3, b As Vector3) As Single
                           ' Square-root gaps make the curve centripetal; the floor keeps
                           ' coincident points from dividing by zero below.
                           Return MathF.Max(MathF.Sqrt(Vector3.Distance(a, b)), 0.0001F)
                       End Function
            Dim t0 As Single = 0
            Dim t1 = t0 + time(p2, p0)
            Dim t2 = t1 + time(p0, p1)
            Dim t3 = t2 + time(p1, p3)
            ' Fractions 0 and 1 map to t1 and t2, where the pyramid returns exactly p0 and p1, so
            ' the curve passes through every point.
            Dim ti = t1 + fraction * (t2 - t1)
            Dim L01 = ((t1 - ti) * p2 + (ti - t0) * p0) / (t1 - t0)
            Dim L12 = ((t2 - ti) * p0 + (ti - t1) * p1) / (t2 - t1)
            Dim L23 = ((t3 - ti) * p1 + (ti - t2) * p3) / (t3 - t2)
            Dim L012 = ((t2 - ti) * L01 + (ti - t0) * L12) / (t2 - t0)
            Dim L123 = ((t3 - ti) * L12 + (ti - t1) * L23) / (t3 - t1)
            Return ((t2 - ti) * L012 + (ti - t1) * L123) / (t2 - t1)
        End Function

        ''' <summary>
        ''' The share of the rail travelled at the time: 0 if the camera is at the first point of the rail, 1 if it is at 
        ''' the last point.
        ''' </summary>
        Public Function Progress(time As Single) As Single
            If Not (Length > 0) Then Return 0
            Return DistanceAt(time) / Length
        End Function

        ''' <summary>
        ''' The distance measured from the start point of the rail at the time based on the easing of the rail. Before the 
        ''' first key and after the last one it stays at the ends; during a hold it stays at the point.
        ''' </summary>
        Public Function DistanceAt(time As Single) As Single
            Dim keyCount = _keyTimes.Length
            If keyCount = 0 Then Return 0
            If time <= _keyTimes(0) Then Return _keyDistances(0)
            If time >= _keyTimes(keyCount - 1) Then Return _keyDistances(keyCount - 1)

            Dim i = 0
            ' Finds the last key at or before time, capped so i + 1 stays a valid index.
            While i < keyCount - 2 AndAlso _keyTimes(i + 1) <= time
                i += 1
            End While
            Dim difference = _keyTimes(i + 1) - _keyTimes(i)
            ' Keys that do not advance in time jump straight to the later distance.
            If difference <= 0 Then Return _keyDistances(i + 1)

            Dim t = (time - _keyTimes(i)) / difference
            Dim from = _keyDistances(i)
            Dim [to] = _keyDistances(i + 1)
            ' Step waits at from until the next key; any easing besides Step and Linear uses the
            ' cubic below.
            Select Case Ease
                Case KeyEase.Step
                    Return from
                Case KeyEase.Linear
                    Return from + ([to] - from) * t
            End Select

            Dim t2 = t * t
            Dim t3 = t2 * t
            ' Cubic Hermite with slopes speed × difference, clamped inside the two key distances.
            ' Example: 0 to 10 with both speeds 0 gives 5 at t = 0.5.
            Return Math.Clamp((2 * t3 - 3 * t2 + 1) * from + (t3 - 2 * t2 + t) * difference * _keySpeeds(i) +
                              (-2 * t3 + 3 * t2) * [to] + (t3 - t2) * difference * _keySpeeds(i + 1),
                              Math.Min(from, [to]), Math.Max(from, [to]))
        End Function

        ''' <summary>
        ''' The point of the rail at the time.
        ''' </summary>
        Public Function PositionAt(time As Single) As Vector3
            Return PointAt(DistanceAt(time))
        End Function

        ''' <summary>
        ''' The point of the rail at a distance from its start.
        ''' </summary>
        Public Function PointAt(distance As Single) As Vector3
            Return PointAlong(If(Length > 0, distance / Length, 0))
        End Function

        ''' <summary>
        ''' The point at the given share of the rail's length. The value of the share is clamped between 0 and 1.
        ''' </summary>
        Public Function PointAlong(share As Single) As Vector3
            ' With fewer than two points or no length every share gives the first point, or the
            ' origin when there are none.
            If _points.Length < 2 OrElse Length <= 0 Then Return If(_points.Length = 0, Vector3.Zero, _points(0))

            Dim sought = Math.Clamp(share, 0, 1) * Length
            Dim low = 0
            Dim high = _lengths.Length - 1
            ' Keeps _lengths(low) ≤ sought until high = low + 1; the spot between those samples,
            ' divided by 48, is the curve place.
            While high - low > 1
                Dim [mid] = (low + high) \ 2
                If _lengths([mid]) <= sought Then
                    low = [mid]
                Else
                    high = [mid]
                End If
            End While
            Dim scope = _lengths(high) - _lengths(low)
            Dim t = If(scope > 0, (sought - _lengths(low)) / scope, 0)
            Return Curve((low + t) / CameraDolly.Pieces)
        End Function

        ''' <summary>
        ''' Checks that the track meets the limitations of a camera rail, otherwise it gives back an error description as a 
        ''' string. A rail needs between 1 and <see cref="MaxPoints"/> finite points, a time and a hold for each point 
        ''' between 0 and a million seconds, times that do not move back before the previous hold ends, and a known easing.
        ''' </summary>
        Public Function ValidationError() As String
            If _points.Length = 0 Then Return "A dolly track needs a point."
            If _points.Length > MaxPoints Then Return "A dolly track can have up to 256 points."
            ' Points farther than a million units from the origin fail with this same message.
            If _points.Any(Function(point) Not Single.IsFinite(point.X) OrElse Not Single.IsFinite(point.Y) OrElse
                                           Not Single.IsFinite(point.Z) OrElse point.Length() > 1000000) Then _
                Return "Dolly points must be finite."
            If _times.Length <> _points.Length OrElse _holds.Length <> _points.Length Then _
                Return "A dolly track needs a time and a hold for each point."
            For i = 0 To _points.Length - 1
                If Not Single.IsFinite(_times(i)) OrElse Not Single.IsFinite(_holds(i)) OrElse _times(i) < 0 OrElse
                   _holds(i) < 0 OrElse _times(i) + _holds(i) > 1000000 Then _
                    Return "Dolly times and holds must be between 0 and a million seconds."
                ' Example: a point at 2 with a hold of 1 lets the next point be reached at 3 at
                ' the earliest.
                If i > 0 AndAlso _times(i) < _times(i - 1) + _holds(i - 1) Then _
                    Return "Each point of a dolly track is reached no sooner than the one before is left."
            Next
            If Not [Enum].IsDefined(GetType(KeyEase), Ease) Then Return "Unknown dolly easing."
            Return Nothing
        End Function

        ''' <inheritdoc/>
        Public Overloads Function Equals(other As CameraDolly) As Boolean Implements IEquatable(Of CameraDolly).Equals
            Return other IsNot Nothing AndAlso Ease = other.Ease AndAlso _points.SequenceEqual(other._points) AndAlso
                   _times.SequenceEqual(other._times) AndAlso _holds.SequenceEqual(other._holds)
        End Function

        Public Overrides Function Equals(obj As Object) As Boolean
            Return Equals(TryCast(obj, CameraDolly))
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return HashCode.Combine(_points.Length, Start, [End], Ease)
        End Function

    End Class

End Namespace
