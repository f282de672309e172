Imports System.Numerics
Imports BradeZo.BradeZo.Core.Scene.SceneGraph
Imports BradeZo.BradeZo.Utils.Math

Namespace Core.Rendering.D3D

''' <summary>
''' The scene's punctual lights, laid out for the GPU.
'''
''' Two structures travel together. <see cref="Records"/> is a flat list of
''' lights, sixteen floats per light, so a shader reads light <c>i</c> at
''' <c>i * 16</c>. <see cref="Cells"/> says, for each cell of a
''' three-dimensional grid fitted over the scene and its lights, which records
''' reach that cell, strongest contribution first and capped at
''' <see cref="MaxPerCell"/> each.
'''
''' When a cell is crowded, the lights it drops are the ones contributing least.
''' </summary>
Public NotInheritable Class LightGrid

    ''' <summary>
    ''' Floats per light record: position (3) and kind (1), direction (3) and size
    ''' (1, for a sun its angular radius in radians), linear colour times strength
    ''' (3), the cosines of the outer and inner cone half-angles, the reach (huge
    ''' for a sun), and two spare words that keep the stride a multiple of
    ''' sixteen bytes.
    ''' </summary>
    Public Const RecordFloats As Integer = 16

    ''' <summary>
    ''' The most lights a grid carries; lights past this many are left out.
    ''' </summary>
    Public Const MaxLights As Integer = 65_536

    ''' <summary>
    ''' The longest light list any cell carries, which keeps the shader's loop
    ''' bounded.
    ''' </summary>
    Public Const MaxPerCell As Integer = 32

    ''' <summary>
    ''' More cells than this and the longest axis is halved until the grid fits.
    ''' </summary>
    Public Const MaxCells As Integer = 4096

    ''' <summary>
    ''' The brightness below which a light no longer counts as reaching a point.
    ''' </summary>
    Public Const Cutoff As Single = 0.004F

    ''' <summary>
    ''' Roughly how much list building a grid may cost; the more lights, the fewer
    ''' cells the grid aims for.
    ''' </summary>
    Private Const BuildBudget As Long = 6_000_000

    Public Records As Single() = Array.Empty(Of Single)()
    ''' <summary>
    ''' The header of the single default cell: offset 0 and count 0.
    ''' </summary>
    Public Cells As UInteger() = New UInteger(1) {}
    Public Origin As Vector3
    Public Scale As Vector3 = Vector3.One
    Public Dims As (X As Integer, Y As Integer, Z As Integer) = (1, 1, 1)
    Public Count As Integer

    ''' <summary>
    ''' Each channel is clamped to 0..1, then raised to 2.2, so 0.5 becomes about 0.218.
    ''' </summary>
    Private Shared Function Linear(colour As Vector3) As Vector3
        Return New Vector3(
            Single.Pow(Math.Clamp(colour.X, 0.0F, 1.0F), 2.2F),
            Single.Pow(Math.Clamp(colour.Y, 0.0F, 1.0F), 2.2F),
            Single.Pow(Math.Clamp(colour.Z, 0.0F, 1.0F), 2.2F))
    End Function

    ''' <summary>
    ''' The distance at which this light's brightness, falling off with the square
    ''' of the distance, drops to <see cref="Cutoff"/>.
    ''' </summary>
    Public Shared Function Reach(light As SceneLight) As Single
        Dim luminance = Linear(light.Colour) * light.Strength
        Dim peak = Single.Max(luminance.X, Single.Max(luminance.Y, luminance.Z))
        ' Peak 1 reaches sqrt(1 / 0.004), about 15.8 units.
        Return Single.Sqrt(peak / Cutoff)
    End Function

    ''' <summary>
    ''' Packs <paramref name="lights"/> and works out which ones reach each cell of
    ''' a grid fitted over the lights and <paramref name="scene"/>.
    ''' </summary>
    Public Shared Function Build(lights As IReadOnlyList(Of SceneLight), scene As BoundingBox) As LightGrid
        Dim grid As New LightGrid
        ' Lights past MaxLights are ignored and never appear in Records.
        Dim count = Math.Min(lights.Count, MaxLights)
        grid.Count = count
        ' No lights: the defaults stand, with no records and one empty cell.
        If count = 0 Then Return grid

        ' The packed lights, their peak brightness, and how far each reaches
        ' before it falls below the cutoff.
        Dim records(count * RecordFloats - 1) As Single
        Dim peaks(count - 1) As Single
        Dim reaches(count - 1) As Single

        ' The bounds of the placed lights and the scene.
        Dim bottom As New Vector3(Single.MaxValue)
        Dim top As New Vector3(Single.MinValue)
        Dim placed = False
        For index = 0 To count - 1
            Dim light = lights(index)
            Dim at = index * RecordFloats
            Dim luminance = Linear(light.Colour) * light.Strength
            Dim isSun = light.Kind = LightKind.Sun
            Dim halfAngle = light.ConeDegrees * 0.5F * Single.Pi / 180.0F
            Dim outerCos = Single.Cos(halfAngle)
            ' Zero softness makes the inner cosine equal the outer, so it is lifted 0.0001 above;
            ' full softness gives an inner cosine of 1.
            Dim innerCos = Math.Max(Single.Cos(halfAngle * (1.0F - light.Softness)), outerCos + 0.0001F)

            Dim peak = Single.Max(luminance.X, Single.Max(luminance.Y, luminance.Z))
            ' Single.MaxValue is the marker tested later for covering every cell. Other reaches
            ' stay at least 0.0001, even for a black or zero-strength light.
            Dim reach = If(isSun, Single.MaxValue, Single.Max(Single.Sqrt(peak / Cutoff), 0.0001F))

            peaks(index) = peak
            reaches(index) = reach

            ' A sun's size is read as a full angle in degrees and stored as a half-angle in
            ' radians; 0.5 becomes about 0.00436.
            Array.Copy({
                light.Position.X, light.Position.Y, light.Position.Z, CSng(light.Kind),
                light.Direction.X, light.Direction.Y, light.Direction.Z,
                If(isSun, light.Size * 0.5F * Single.Pi / 180.0F, light.Size),
                luminance.X, luminance.Y, luminance.Z, outerCos, innerCos,
                If(isSun, 1.0E+18F, reach),
                0.0F, 0.0F}, 0, records, at, RecordFloats)

            ' A sun has no position worth fitting the grid to.
            If Not isSun Then
                bottom = Vector3.Min(bottom, light.Position)
                top = Vector3.Max(top, light.Position)
                placed = True
            End If
        Next

        grid.Records = records
        If scene.IsValid() AndAlso scene.IsFinite Then
            bottom = Vector3.Min(bottom, scene.Min)
            top = Vector3.Max(top, scene.Max)
            placed = True
        End If
        ' With no placed light and no usable scene box, the padding turns this into a unit cube
        ' around the origin.
        If Not placed Then
            bottom = Vector3.Zero
            top = Vector3.Zero
        End If

        ' Pads by 5% of the box diagonal, at least 0.5 per side; a diagonal of 100 gets 5 units on
        ' every side.
        Dim margin As New Vector3(Single.Max(0.5F, (top - bottom).Length() * 0.05F))
        bottom -= margin
        top += margin
        Dim extent = top - bottom

        ' Aim for as many cells as the build budget allows for this many lights,
        ' up to MaxCells; the cell edge follows from the volume.
        Dim target As Integer = CInt(Math.Clamp(BuildBudget \ count, 1, MaxCells))
        ' The edge of a cube cell that splits the volume into the target count. The padding makes
        ' every extent at least 1, so the volume is never zero.
        Dim cellEdge = Single.Cbrt(extent.X * extent.Y * extent.Z / target)
        ' Flooring and the 1 to 64 limit per axis mean the product can land above or below the
        ' target.
        Dim dimsFor = Function(length As Single) Math.Clamp(CInt(Single.Floor(length / Single.Max(cellEdge, 0.000001F))), 1, 64)
        Dim nx = dimsFor(extent.X)
        Dim ny = dimsFor(extent.Y)
        Dim nz = dimsFor(extent.Z)

        ' Too many cells: halve the longest axis until the grid fits.
        While nx * ny * nz > MaxCells
            If nx >= ny AndAlso nx >= nz Then
                nx = Math.Max(1, nx \ 2)
            ElseIf ny >= nz Then
                ny = Math.Max(1, ny \ 2)
            Else
                nz = Math.Max(1, nz \ 2)
            End If
        End While
        ' Recomputed from the final counts so the cells tile the padded box exactly; they need not
        ' be cubes.
        Dim cellSize As New Vector3(extent.X / nx, extent.Y / ny, extent.Z / nz)
        grid.Origin = bottom
        grid.Dims = (nx, ny, nz)
        grid.Scale = New Vector3(1.0F / cellSize.X, 1.0F / cellSize.Y, 1.0F / cellSize.Z)

        ' The cell lists: each cell keeps up to MaxPerCell lights, sorted so the
        ' strongest contribution is first.
        Dim cells = nx * ny * nz
        Dim holdIndex(cells * MaxPerCell - 1) As Integer
        Dim holdValue(cells * MaxPerCell - 1) As Single
        ' Each cell owns MaxPerCell slots starting at cell * MaxPerCell in both arrays.
        Dim holdCount(cells - 1) As Integer
        ' The squared half-diagonal of a cell; for cells 2 by 2 by 2 it is 0.25 * 12 = 3.
        Dim cellSpan = 0.25F * cellSize.LengthSquared()

        For index = 0 To count - 1
            Dim light = lights(index)
            Dim reach = reaches(index)
            Dim minX As Integer = 0
            Dim maxX As Integer = nx - 1
            Dim minY As Integer = 0
            Dim maxY As Integer = ny - 1
            Dim minZ As Integer = 0
            Dim maxZ As Integer = nz - 1

            ' A sun keeps the full cell range set above; a finite reach is narrowed to the cells
            ' its reach box overlaps.
            If reach < Single.MaxValue Then
                Dim lo = (light.Position - New Vector3(reach) - bottom) * grid.Scale
                Dim hi = (light.Position + New Vector3(reach) - bottom) * grid.Scale
                minX = Math.Clamp(CInt(Single.Floor(lo.X)), 0, nx - 1)
                maxX = Math.Clamp(CInt(Single.Floor(hi.X)), 0, nx - 1)
                minY = Math.Clamp(CInt(Single.Floor(lo.Y)), 0, ny - 1)
                maxY = Math.Clamp(CInt(Single.Floor(hi.Y)), 0, ny - 1)
                minZ = Math.Clamp(CInt(Single.Floor(lo.Z)), 0, nz - 1)
                maxZ = Math.Clamp(CInt(Single.Floor(hi.Z)), 0, nz - 1)
            End If

            ' Insert the light into each cell it reaches, ordered by contribution;
            ' a full cell drops its weakest entry.
            For cz = minZ To maxZ
                For cy = minY To maxY
                    For cx = minX To maxX
                        Dim contribution As Single
                        If reach = Single.MaxValue Then
                            ' Suns reach every cell. This weight sorts them ahead of point lights
                            ' of ordinary strength, and orders suns among themselves by peak.
                            contribution = 1.0E+20F * (1.0F + peaks(index))
                        Else
                            Dim cellStart = bottom + New Vector3(CSng(cx), CSng(cy), CSng(cz)) * cellSize
                            ' The box range above only bounds the sphere of reach. This skips
                            ' cells whose nearest point still lies beyond it.
                            If Vector3.DistanceSquared(light.Position, Vector3.Clamp(light.Position, cellStart, cellStart + cellSize)) > reach * reach Then Continue For
                            ' Peak over squared distance to the cell centre. One percent of the
                            ' squared half-diagonal is added so a light sitting exactly at the
                            ' centre still gives a finite value.
                            contribution = peaks(index) / (Vector3.DistanceSquared(light.Position, cellStart + cellSize * 0.5F) + cellSpan * 0.01F)
                        End If

                        Dim cell = cx + nx * (cy + ny * cz)
                        Dim base = cell * MaxPerCell
                        Dim held = holdCount(cell)
                        ' A full cell accepts a newcomer only if it beats the weakest held entry,
                        ' which is the last one. That slot is then reused by the insertion below.
                        ' Equal contributions never displace one another, so among ties the lower
                        ' light index stays.
                        If held = MaxPerCell Then
                            If contribution <= holdValue(base + held - 1) Then Continue For
                            held -= 1
                        End If

                        Dim slot = base + held
                        ' Shifting from the end keeps each list in descending contribution. The
                        ' strict comparison places a newcomer after entries of equal weight.
                        While slot > base AndAlso holdValue(slot - 1) < contribution
                            holdIndex(slot) = holdIndex(slot - 1)
                            holdValue(slot) = holdValue(slot - 1)
                            slot -= 1
                        End While
                        holdIndex(slot) = index
                        holdValue(slot) = contribution
                        holdCount(cell) = held + 1
                    Next
                Next
            Next
        Next

        Dim listed = 0
        For cell = 0 To cells - 1
            listed += holdCount(cell)
        Next

        ' After two header words per cell, the offset of its list in this same array and its
        ' length, all lists follow back to back. With two cells holding three and one lights,
        ' words 0 to 3 read 4, 3, 7, 1 and the indices fill words 4 to 7. One list word is always
        ' allocated, even when no cell lists any light.
        Dim words(cells * 2 + Math.Max(listed, 1) - 1) As UInteger
        Dim offset = cells * 2
        For cell = 0 To cells - 1
            words(cell * 2) = CUInt(offset)
            words(cell * 2 + 1) = CUInt(holdCount(cell))
            For slot = 0 To holdCount(cell) - 1
                words(offset) = CUInt(holdIndex(cell * MaxPerCell + slot))
                offset += 1
            Next
        Next
        grid.Cells = words

        Return grid
    End Function

    ''' <summary>
    ''' The lights listed for the cell <paramref name="point"/> lies in, strongest
    ''' first and none beyond <see cref="MaxPerCell"/>.
    ''' </summary>
    Public Function LightsAt(point As Vector3) As Integer()
        ' A point outside the grid clamps to the nearest boundary cell.
        If Count = 0 Then Return Array.Empty(Of Integer)()
        Dim cell = (point - Origin) * Scale
        Dim i = Math.Clamp(CInt(Single.Floor(cell.X)), 0, Dims.X - 1)
        Dim j = Math.Clamp(CInt(Single.Floor(cell.Y)), 0, Dims.Y - 1)
        Dim k = Math.Clamp(CInt(Single.Floor(cell.Z)), 0, Dims.Z - 1)
        Dim entry = i + Dims.X * (j + Dims.Y * k)
        Dim result(CInt(Cells(entry * 2 + 1)) - 1) As Integer
        For slot = 0 To result.Length - 1
            result(slot) = CInt(Cells(CInt(Cells(entry * 2)) + slot))
        Next
        Return result
    End Function
End Class
End Namespace
