Imports System.Numerics
Imports BradeZo.BradeZo.Utils.Math

Namespace Core.Scene.SceneGraph

    ''' <summary>
    ''' A non destructive local shaping applied to a primitive: a twist, a bend and a taper about
    ''' the X, Y and Z axes and a surface noise, together with a repetition of copies of the
    ''' result along those axes and a circular ring of copies about one of them. The axes live in
    ''' the primitive's local space, so the shaping turns with the object. "None" changes nothing.
    ''' </summary>
    Public Structure PrimitiveDeformation

        ''' <summary>Twist and bend about each local axis in degrees per unit, taper per unit.</summary>
        Public Twist, Bend, Taper As Vector3

        ''' <summary>Noise strength and frequency, followed by the repeat counts and spacing.</summary>
        Public NoiseAmount, NoiseFrequency As Single
        Public RepeatX, RepeatY, RepeatZ As Integer
        Public RepeatSpacing As Vector3

        ''' <summary>Copies about the circle, the radius, and the axis (0 to 2 for X, Y and Z).</summary>
        Public RadialCount As Integer
        Public RadialRadius As Single
        Public RadialAxis As Integer

        Public Const MaxRate As Single = 720.0F
        Public Const MaxTaper As Single = 100.0F
        Public Const MaxRepeat As Integer = 64
        Public Const MinTaperScale As Single = 0.05F
        Public Const ValueCount As Integer = 20

        ''' <summary>
        ''' The steepness of the noise per unit of amount and frequency, by which the factor of
        ''' a distance estimate is damped.
        ''' </summary>
        Public Const NoiseSteepness As Single = 4.0F

        ''' <summary>
        ''' Start from None rather than New PrimitiveDeformation(), whose frequency, counts and
        ''' spacing of 0 fail ValidationError. The nonzero frequency, spacing, radius and axis here
        ''' have no effect while the counts stay 1 and the noise amount 0.
        ''' </summary>
        Public Shared ReadOnly None As PrimitiveDeformation = New PrimitiveDeformation() With {
            .NoiseFrequency = 2.0F,
            .RepeatX = 1, .RepeatY = 1, .RepeatZ = 1, .RepeatSpacing = New Vector3(2.0F),
            .RadialCount = 1, .RadialRadius = 2.0F, .RadialAxis = 1}

        ''' <summary>
        ''' Frequency, spacing, radius and axis are left out because none of them changes a point or
        ''' a bound when every count is 1 and the amount is 0.
        ''' </summary>
        Public ReadOnly Property IsNone As Boolean
            Get
                Return Twist = Vector3.Zero AndAlso Bend = Vector3.Zero AndAlso
                       Taper = Vector3.Zero AndAlso NoiseAmount = 0.0F AndAlso
                       RepeatX = 1 AndAlso RepeatY = 1 AndAlso RepeatZ = 1 AndAlso RadialCount = 1
            End Get
        End Property

        Private Shared Function Within(v As Vector3, limit As Single) As Boolean
            Return Single.IsFinite(v.X) AndAlso Single.IsFinite(v.Y) AndAlso Single.IsFinite(v.Z) AndAlso
                   MathF.Max(MathF.Abs(v.X), MathF.Max(MathF.Abs(v.Y), MathF.Abs(v.Z))) <= limit
        End Function

        ''' <summary>Why this deformation is unusable, or Nothing when it is usable.</summary>
        Public Function ValidationError() As String
            If Not Within(Twist, MaxRate) OrElse Not Within(Bend, MaxRate) Then Return "Twist and bend must be within 720 degrees per unit."
            If Not Within(Taper, MaxTaper) Then Return "Taper must be within 100 per unit."
            If Not Single.IsFinite(NoiseAmount) OrElse NoiseAmount < 0.0F OrElse NoiseAmount > 1.0E+6F Then Return "Noise amount must be finite and nonnegative."
            If Not Single.IsFinite(NoiseFrequency) OrElse NoiseFrequency <= 0.0F OrElse NoiseFrequency > 1.0E+6F Then Return "Noise frequency must be finite and positive."
            If RepeatX < 1 OrElse RepeatY < 1 OrElse RepeatZ < 1 OrElse RepeatX > MaxRepeat OrElse RepeatY > MaxRepeat OrElse RepeatZ > MaxRepeat Then Return "Repeat counts must be between 1 and 64."
            ' Spacing must be above zero because FoldAxis divides by it.
            If Not Within(RepeatSpacing, 1.0E+6F) OrElse MathF.Min(RepeatSpacing.X, MathF.Min(RepeatSpacing.Y, RepeatSpacing.Z)) <= 0.0F Then Return "Repeat spacing must be finite and positive."
            If RadialCount < 1 OrElse RadialCount > MaxRepeat OrElse RadialAxis < 0 OrElse RadialAxis > 2 Then Return "A ring has 1 to 64 copies about the X, Y or Z axis."
            If Not Single.IsFinite(RadialRadius) OrElse RadialRadius < 0.0F OrElse RadialRadius > 1.0E+6F Then Return "The ring radius must be finite and nonnegative."
            Return Nothing
        End Function

        ''' <summary>
        ''' Twenty values in a fixed order that FromArray reads by index. Counts and the axis are
        ''' whole numbers of at most 64, so Single holds them exactly.
        ''' </summary>
        Public Function ToArray() As Single()
            Return {Twist.X, Twist.Y, Twist.Z, Bend.X, Bend.Y, Bend.Z, Taper.X, Taper.Y, Taper.Z,
                    NoiseAmount, NoiseFrequency, RepeatX, RepeatY, RepeatZ,
                    RepeatSpacing.X, RepeatSpacing.Y, RepeatSpacing.Z, RadialCount, RadialRadius, RadialAxis}
        End Function

        ''' <summary>Rebuilds a deformation from its stored values.</summary>
        Public Shared Function FromArray(values As Single()) As PrimitiveDeformation
            If values Is Nothing OrElse values.Length = 0 Then Return None
            If values.Any(Function(v As Single) Not Single.IsFinite(v)) Then Throw New ArgumentException("Invalid deformation values.")
            ' Counts must be whole and of magnitude at most 64 so that CInt is exact. Their sign
            ' and exact ranges are left to ValidationError, which this method does not call.
            Dim whole As Func(Of Single, Boolean) = Function(v As Single) v = MathF.Truncate(v) AndAlso MathF.Abs(v) <= MaxRepeat
            ' Eleven values hold a twist and a taper about Y, a bend about X, noise amount and
            ' frequency, three counts and the spacing. The ring fields keep None's values.
            If values.Length = 11 Then
                If Not Enumerable.Range(5, 3).All(Function(i As Integer) whole(values(i))) Then Throw New ArgumentException("Invalid deformation values.")
                Dim legacy As PrimitiveDeformation = None
                legacy.Twist = New Vector3(0.0F, values(0), 0.0F)
                legacy.Bend = New Vector3(values(1), 0.0F, 0.0F)
                legacy.Taper = New Vector3(0.0F, values(2), 0.0F)
                legacy.NoiseAmount = values(3)
                legacy.NoiseFrequency = values(4)
                legacy.RepeatX = CInt(values(5))
                legacy.RepeatY = CInt(values(6))
                legacy.RepeatZ = CInt(values(7))
                legacy.RepeatSpacing = New Vector3(values(8), values(9), values(10))
                Return legacy
            End If
            ' Indices 11 to 13, 17 and 19 hold the counts and the axis.
            If values.Length <> ValueCount OrElse Not (New Integer() {11, 12, 13, 17, 19}).All(Function(i As Integer) whole(values(i))) Then Throw New ArgumentException("Invalid deformation values.")
            Return New PrimitiveDeformation() With {
                .Twist = New Vector3(values(0), values(1), values(2)), .Bend = New Vector3(values(3), values(4), values(5)), .Taper = New Vector3(values(6), values(7), values(8)),
                .NoiseAmount = values(9), .NoiseFrequency = values(10),
                .RepeatX = CInt(values(11)), .RepeatY = CInt(values(12)), .RepeatZ = CInt(values(13)),
                .RepeatSpacing = New Vector3(values(14), values(15), values(16)),
                .RadialCount = CInt(values(17)), .RadialRadius = values(18), .RadialAxis = CInt(values(19))}
        End Function

        ''' <summary>
        ''' Rotates the components cyclically so the chosen axis becomes Y; FromY is the exact
        ''' inverse. Any axis other than 0 or 2 counts as Y.
        ''' </summary>
        Private Shared Function ToY(p As Vector3, axis As Integer) As Vector3
            Select Case axis
                Case 2 : Return New Vector3(p.Y, p.Z, p.X)
                Case 0 : Return New Vector3(p.Z, p.X, p.Y)
                Case Else : Return p
            End Select
        End Function

        Private Shared Function FromY(p As Vector3, axis As Integer) As Vector3
            Select Case axis
                Case 2 : Return New Vector3(p.Z, p.X, p.Y)
                Case 0 : Return New Vector3(p.Y, p.Z, p.X)
                Case Else : Return p
            End Select
        End Function

        ''' <summary>
        ''' Any axis other than 0 or 1 reads Z.
        ''' </summary>
        Private Shared Function Part(v As Vector3, axis As Integer) As Single
            Select Case axis
                Case 1 : Return v.Y
                Case 0 : Return v.X
                Case Else : Return v.Z
            End Select
        End Function

        ''' <summary>
        ''' The number of fold combinations: one when there are no copies, otherwise one for each
        ''' choice of neighbouring copy along the ring and the three axes.
        ''' </summary>
        Public ReadOnly Property FoldChoices As Integer
            Get
                ' Four choice bits (ring, X, Y, Z) give 16 combinations. Fold rejects those whose
                ' bits name an axis without copies, so a caller can loop over all of them.
                Return If(RadialCount <= 1 AndAlso RepeatX <= 1 AndAlso RepeatY <= 1 AndAlso RepeatZ <= 1, 1, 16)
            End Get
        End Property

        ''' <summary>
        ''' Maps a point onto the nearest copy of the ring and the repeated lattice; each bit of the
        ''' choice moves to the adjacent copy instead, along the ring, X, Y and Z. False means the
        ''' combination selects no copy of the shape and the caller skips the part.
        ''' </summary>
        Public Function Fold(p As Vector3, choice As Integer, ByRef folded As Vector3) As Boolean
            ' On False, folded keeps the unfolded input.
            folded = p
            If RadialCount > 1 Then
                Dim t As Vector3 = ToY(p, RadialAxis)
                Dim sector As Single = 6.2831855F / RadialCount
                ' This is the angle measured in sectors, so rounding picks the nearest copy. With
                ' 4 copies, a point at 100 degrees has index 1.11 and turn 1, and rotating by -90
                ' degrees brings it to 10 degrees. The neighbour bit moves turn to 2 because the
                ' point lies past that copy's centre.
                Dim index As Single = MathF.Atan2(t.Z, t.X) / sector
                Dim turn As Single = MathF.Floor(index + 0.5F)
                If (choice And 1) <> 0 Then turn += If(index - turn >= 0.0F, 1.0F, -1.0F)
                Dim angle As Single = sector * turn, c As Single = MathF.Cos(angle), s As Single = MathF.Sin(angle)
                ' Rotates by minus the copy's angle, then shifts by the radius so the copy's
                ' centre lands on the origin.
                p = FromY(New Vector3(c * t.X + s * t.Z - RadialRadius, t.Y, c * t.Z - s * t.X), RadialAxis)
            ElseIf (choice And 1) <> 0 Then
                ' Without a ring this choice would only repeat the one without bit 1.
                Return False
            End If
            If Not FoldAxis(p.X, RepeatSpacing.X, RepeatX, (choice And 2) <> 0) OrElse
               Not FoldAxis(p.Y, RepeatSpacing.Y, RepeatY, (choice And 4) <> 0) OrElse
               Not FoldAxis(p.Z, RepeatSpacing.Z, RepeatZ, (choice And 8) <> 0) Then Return False
            folded = p
            Return True
        End Function

        Private Shared Function FoldAxis(ByRef value As Single, spacing As Single, count As Integer, neighbour As Boolean) As Boolean
            ' A single copy has no neighbour, so that choice is rejected rather than counted
            ' twice.
            If count <= 1 Then Return Not neighbour
            ' Copies are centred on the origin: count 3 with spacing 2 places them at -2, 0 and 2.
            ' A value of 1.8 gives slot 1.9 and copy 2, folding to -0.2; as a neighbour it takes
            ' copy 1 and stays 1.8.
            Dim center As Single = (count - 1) * 0.5F, slot As Single = value / spacing + center
            ' Clamping folds points beyond either end onto the end copy.
            Dim copy As Single = Math.Clamp(MathF.Floor(slot + 0.5F), 0.0F, count - 1)
            If neighbour Then
                copy += If(slot - copy >= 0.0F, 1.0F, -1.0F)
                If copy < 0.0F OrElse copy > count - 1 Then Return False
            End If
            value -= spacing * (copy - center)
            Return True
        End Function

        ''' <summary>
        ''' A point pulled back into the undeformed shape, undoing the bend, the twist and the
        ''' taper about each axis in turn. The factor is reduced by how far each step can stretch
        ''' distances, so that an estimate made on the undeformed shape stays conservative.
        ''' </summary>
        Public Function Straighten(p As Vector3, taperReach As Vector3, twistReach As Vector3, ByRef factor As Single) As Vector3
            ' Undoes bend, twist, then taper, each from Z down to X. This is the reverse of the
            ' order Extent applies them, as an inverse must be.
            For axis As Integer = 2 To 0 Step -1
                Dim rate As Single = Part(Bend, axis)
                If rate = 0.0F Then Continue For
                ' The bend works in the plane that ToY gives for (axis + 1) mod 3, leaving the
                ' third component alone.
                Dim b As Vector3 = ToY(p, (axis + 1) Mod 3)
                Dim angle As Single = MathF.Abs(rate) * 0.017453292F, side As Single = If(rate > 0.0F, 1.0F, -1.0F)
                ' 1/angle is the bend radius: 90 degrees per unit gives about 0.637. The arc angle
                ' times that radius recovers the straight length.
                Dim arm As Single = 1.0F / angle - side * b.Y, reach As Single = MathF.Sqrt(b.X * b.X + arm * arm)
                b.X = MathF.Atan2(b.X, arm) / angle
                b.Y = side * (1.0F / angle - reach)
                ' An arc at distance reach is reach/radius times as long as the straight segment.
                ' Only shrinking lowers the factor, and by at most tenfold.
                factor *= MathF.Min(1.0F, MathF.Max(angle * reach, 0.1F))
                p = FromY(b, (axis + 1) Mod 3)
            Next
            For axis As Integer = 2 To 0 Step -1
                Dim rate As Single = Part(Twist, axis)
                If rate = 0.0F Then Continue For
                Dim b As Vector3 = ToY(p, axis)
                Dim reach As Single = Part(twistReach, axis)
                Dim angle As Single = rate * 0.017453292F, turn As Single = angle * b.Y
                Dim c As Single = MathF.Cos(turn), s As Single = MathF.Sin(turn)
                ' The shear of a twist at distance r is angle times r, taken at the larger of the
                ' point's own distance and the reach from Extent. At 90 degrees per unit and r = 1
                ' the factor is divided by about 1.86.
                factor /= MathF.Sqrt(1.0F + angle * angle * MathF.Max(b.X * b.X + b.Z * b.Z, reach * reach))
                p = FromY(New Vector3(c * b.X - s * b.Z, b.Y, s * b.X + c * b.Z), axis)
            Next
            For axis As Integer = 2 To 0 Step -1
                Dim rate As Single = Part(Taper, axis)
                If rate = 0.0F Then Continue For
                Dim b As Vector3 = ToY(p, axis)
                Dim reach As Single = Part(taperReach, axis)
                ' The floor keeps the divisor positive, so points past the narrow end are neither
                ' mirrored nor sent to infinity. Rate 0.5 at y = 2 gives scale 2, halving X and Z.
                Dim s As Single = MathF.Max(1.0F + rate * b.Y, MinTaperScale)
                b.X /= s
                b.Z /= s
                factor *= (MathF.Min(s, 1.0F) / MathF.Sqrt(1.0F + rate * rate * MathF.Max(b.X * b.X + b.Z * b.Z, reach * reach)))
                p = FromY(b, axis)
            Next
            Return p
        End Function

        ''' <summary>
        ''' The noise offset at a point. The factor that keeps an estimate conservative is damped
        ''' by the steepness of the noise.
        ''' </summary>
        Public Function Displacement(p As Vector3, ByRef factor As Single) As Single
            If NoiseAmount = 0.0F Then Return 0.0F
            ' Amount 0.1 at frequency 2 divides the factor by 1.8.
            factor /= 1.0F + NoiseSteepness * NoiseAmount * NoiseFrequency
            ' Since Noise stays within -1 and 1, the offset never exceeds NoiseAmount, which is
            ' the margin Extent adds.
            Return NoiseAmount * Noise(p * NoiseFrequency)
        End Function

        ''' <summary>
        ''' Pseudo random value noise on three octaves: a hash of whole numbered lattice points,
        ''' blended smoothly between them.
        ''' </summary>
        Public Shared Function Noise(p As Vector3) As Single
            ' Each octave lies within -1 and 1, and the weights sum to 1.75, so dividing by it
            ' keeps the total within -1 and 1.
            Return (ValueNoise(p) + 0.5F * ValueNoise(p * 2.0F) + 0.25F * ValueNoise(p * 4.0F)) / 1.75F
        End Function

        Private Shared Function ValueNoise(p As Vector3) As Single
            Dim cell As Vector3 = New Vector3(MathF.Floor(p.X), MathF.Floor(p.Y), MathF.Floor(p.Z)), f As Vector3 = p - cell
            ' Clamping keeps CInt within Integer range, with room for the +1 neighbours.
            Dim x As Integer = CInt(Math.Clamp(cell.X, -1.0E+9F, 1.0E+9F)),
                y As Integer = CInt(Math.Clamp(cell.Y, -1.0E+9F, 1.0E+9F)),
                z As Integer = CInt(Math.Clamp(cell.Z, -1.0E+9F, 1.0E+9F))
            ' This is the quintic fade 6f^5 - 15f^4 + 10f^3. Its first and second derivatives
            ' vanish at 0 and 1, so the blend has no creases at cell borders.
            f = f * f * f * (f * (f * 6.0F - New Vector3(15.0F)) + New Vector3(10.0F))
            Dim low As Single = Single.Lerp(Single.Lerp(Lattice(x, y, z), Lattice(x + 1, y, z), f.X), Single.Lerp(Lattice(x, y + 1, z), Lattice(x + 1, y + 1, z), f.X), f.Y),
                high As Single = Single.Lerp(Single.Lerp(Lattice(x, y, z + 1), Lattice(x + 1, y, z + 1), f.X), Single.Lerp(Lattice(x, y + 1, z + 1), Lattice(x + 1, y + 1, z + 1), f.X), f.Y)
            Return Single.Lerp(low, high, f.Z)
        End Function

        ' Integer mixing of the scrambled coordinates: exact and independent of the platform;
        ' the divisor keeps every value between -1 and 1.
        Private Shared Function Lattice(x As Integer, y As Integer, z As Integer) As Single
            ' Each product is masked back to 32 bits so the next product fits in ULong and Visual
            ' Basic's overflow checking never throws.
            Dim h As ULong = ((Bits(x) * 2376512323UL) Xor (Bits(y) * 3625334849UL) Xor (Bits(z) * 3407524639UL)) And &HFFFFFFFFUL
            h = ((h Xor (h >> 15)) * 739982445UL) And &HFFFFFFFFUL
            h = ((h Xor (h >> 12)) * 695872825UL) And &HFFFFFFFFUL
            Return CSng((h Xor (h >> 15)) And 65535UL) / 32767.5F - 1.0F
        End Function

        Private Shared Function Bits(value As Integer) As ULong
            ' Widening through Long keeps the two's complement bits: -1 becomes 4294967295.
            Return CULng(value And &HFFFFFFFFL)
        End Function

        ' The largest distance from the axis that any point of the box reaches.
        Private Shared Function Radial(low As Vector3, high As Vector3) As Single
            Return MathF.Sqrt(MathF.Max(low.X * low.X, high.X * high.X) + MathF.Max(low.Z * low.Z, high.Z * high.Z))
        End Function

        ''' <summary>The box the deformation can move a box within.</summary>
        Public Function Bounds(box As BoundingBox) As BoundingBox
            ' The reaches are discarded here; Straighten takes them from Extent.
            Return Extent(box, New Vector3, New Vector3)
        End Function

        ''' <summary>
        ''' The box the deformation can move a box within, together with how far from each axis
        ''' the box reaches before it is tapered and before it is twisted about that axis.
        ''' </summary>
        Public Function Extent(box As BoundingBox, ByRef taperReach As Vector3, ByRef twistReach As Vector3) As BoundingBox
            taperReach = Vector3.Zero
            twistReach = Vector3.Zero
            ' Reaches are cleared first so an unbounded result reports zero reaches.
            If Not box.IsFinite Then Return BoundingBox.Unbounded
            Dim lo As Vector3 = box.Min, hi As Vector3 = box.Max, reach(2) As Single
            For axis As Integer = 0 To 2
                Dim rate As Single = Part(Taper, axis)
                If rate = 0.0F Then Continue For
                Dim a As Vector3 = ToY(lo, axis), b As Vector3 = ToY(hi, axis)
                reach(axis) = Radial(a, b)
                ' The scale is linear along the axis, so its extremes lie at the box's two ends,
                ' after the same floor Straighten applies. Multiplying both bounds by both
                ' extremes covers either sign.
                Dim s0 As Single = MathF.Max(1.0F + rate * a.Y, MinTaperScale),
                    s1 As Single = MathF.Max(1.0F + rate * b.Y, MinTaperScale),
                    lo2 As Single = MathF.Min(s0, s1), hi2 As Single = MathF.Max(s0, s1)
                lo = FromY(New Vector3(MathF.Min(a.X * lo2, a.X * hi2), a.Y, MathF.Min(a.Z * lo2, a.Z * hi2)), axis)
                hi = FromY(New Vector3(MathF.Max(b.X * lo2, b.X * hi2), b.Y, MathF.Max(b.Z * lo2, b.Z * hi2)), axis)
            Next
            taperReach = New Vector3(reach(0), reach(1), reach(2))
            ' The array is reused for the twist reaches, so axes without a twist report 0.
            Array.Clear(reach)
            For axis As Integer = 0 To 2
                If Part(Twist, axis) = 0.0F Then Continue For
                Dim a As Vector3 = ToY(lo, axis), b As Vector3 = ToY(hi, axis),
                    r As Single = Radial(a, b)
                reach(axis) = r
                ' A twist can turn a point to any angle on its circle, so the cross-section
                ' becomes a square of half-width r.
                lo = FromY(New Vector3(-r, a.Y, -r), axis)
                hi = FromY(New Vector3(r, b.Y, r), axis)
            Next
            twistReach = New Vector3(reach(0), reach(1), reach(2))
            For axis As Integer = 0 To 2
                Dim rate As Single = Part(Bend, axis)
                If rate = 0.0F Then Continue For
                Dim a As Vector3 = ToY(lo, (axis + 1) Mod 3), b As Vector3 = ToY(hi, (axis + 1) Mod 3),
                    t As Single = MathF.Max(MathF.Abs(a.X), MathF.Abs(b.X)), v As Single = MathF.Max(MathF.Abs(a.Y), MathF.Abs(b.Y)),
                    radius As Single = t * (1.0F + MathF.Abs(rate) * 0.017453292F * v) + v
                lo = FromY(New Vector3(-radius, -radius, a.Z), (axis + 1) Mod 3)
                hi = FromY(New Vector3(radius, radius, b.Z), (axis + 1) Mod 3)
            Next
            ' Noise moves a point at most NoiseAmount, and centred copies reach spacing × (count -
            ' 1) / 2 on each side: 3 copies 2 apart add 2.
            Dim spill As Vector3 = New Vector3(NoiseAmount) + RepeatSpacing * New Vector3(RepeatX - 1, RepeatY - 1, RepeatZ - 1) * 0.5F
            lo -= spill : hi += spill
            ' The ring is applied after the repeats, the reverse of Fold, which undoes the ring
            ' first. The copies sweep a disc of the radius plus the box's reach about the ring
            ' axis.
            If RadialCount > 1 Then
                Dim a As Vector3 = ToY(lo, RadialAxis), b As Vector3 = ToY(hi, RadialAxis)
                Dim reachXZ As Single = RadialRadius + Radial(a, b)
                lo = FromY(New Vector3(-reachXZ, a.Y, -reachXZ), RadialAxis)
                hi = FromY(New Vector3(reachXZ, b.Y, reachXZ), RadialAxis)
            End If
            Return New BoundingBox(lo, hi)
        End Function

    End Structure

End Namespace
