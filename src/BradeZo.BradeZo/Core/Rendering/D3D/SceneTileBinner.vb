Imports System.Numerics
Imports System.Threading

Namespace Core.Rendering.D3D

    ''' <summary>
    ''' Bins the shader's boolean shape program into screen tiles. The program is
    ''' walked once per group of tiles and again per tile, and each tile keeps only
    ''' the entries that can affect it, so the shader evaluates less.
    '''
    ''' A primitive is dropped from a tile when its bounding sphere, widened by a
    ''' margin for soft blends, lies outside the tile's frustum.
    ''' </summary>
    Friend NotInheritable Class SceneTileBinner

        ''' <summary>
        ''' Tile edge in pixels; the shader must use the same size.
        ''' </summary>
        Public Const TileSize As Integer = 16

        ''' <summary>
        ''' Tiles per side of a group that is pruned together before its tiles.
        ''' </summary>
        Public Const GroupSize As Integer = 8

        ''' <summary>
        ''' Values ahead of the tile records: tiles across, tiles down, tile size
        ''' and one spare.
        ''' </summary>
        Public Const HeaderValues As Integer = 4

        ''' <summary>
        ''' Three ints per tile: offset, count, and the margin the tile was pruned
        ''' with, as the bits of a float.
        ''' </summary>
        Public Const TileValues As Integer = 3

        ''' <summary>
        ''' Flag on the entry of a fused primitive, in the program and in the tile
        ''' lists.
        ''' </summary>
        Public Const Fused As Integer = Integer.MinValue

        ''' <summary>
        ''' What each record of the candidate data is.
        ''' </summary>
        Private Enum Kind As Byte
            Primitive
            Union
            Subtract
            Intersect
            DomainBegin
            DomainEnd
        End Enum

        Private ReadOnly _kind As Kind()
        Private ReadOnly _weight As Single()
        Private ReadOnly _centre As Vector3()
        Private ReadOnly _radius As Single()
        Private ReadOnly _program As Integer()
        Private ReadOnly _baseMargin As Single
        Private ReadOnly _fullMargin As Single

        ''' <summary>Parses the candidate data into its kinds and primitive data.</summary>
        Public Sub New(index As Single())
            ' Records are IndexStrideBytes \ 4 (8) floats apart; a trailing partial record is ignored.
            Dim count = index.Length \ (GpuSceneLayout.IndexStrideBytes \ 4)
            ReDim _kind(0 To count - 1)
            ReDim _weight(0 To count - 1)
            ReDim _centre(0 To count - 1)
            ReDim _radius(0 To count - 1)

            ' The program is kept in postfix order, as the shader evaluates it.
            Dim program As New List(Of Integer)(count)
            Dim widestRadius As Single = 0
            Dim widestHardUnion As Single = 0
            Dim blendMax As Single = 0
            Dim fuseSum As Single = 0
            Dim justFused = False
            For i = 0 To count - 1
                Dim at = i * (GpuSceneLayout.IndexStrideBytes \ 4)
                ' The fourth float selects the kind: below −3.5 a domain end, below −2.5 a begin,
                ' above −1.5 a primitive whose radius it is, and between those an operator.
                Select Case index(at + 3)
                    Case < -3.5F
                        _kind(i) = Kind.DomainEnd

                    Case < -2.5F
                        _kind(i) = Kind.DomainBegin

                    Case > -1.5F
                        _kind(i) = Kind.Primitive
                        _centre(i) = New Vector3(index(at), index(at + 1), index(at + 2))
                        _radius(i) = index(at + 3)
                        ' A fifth float above 0.5 marks a fused primitive. Floats six and seven
                        ' give its blend radius and shape, and its program entry carries the Fused
                        ' bit.
                        If index(at + 4) > 0.5F Then
                            _weight(i) = BlendWeight(0, index(at + 5), index(at + 6), widestRadius, widestHardUnion)
                            fuseSum += _weight(i)
                            blendMax = Math.Max(blendMax, _weight(i))
                            program.Add(i Or Fused)
                            justFused = True
                            Continue For
                        End If

                    Case Else
                        ' Operator codes sit 100 above the first float: 0 and 3 union, 2 and 8
                        ' intersect, every other code subtracts.
                        Dim operation = CInt(index(at)) - OperationTypeBase
                        Select Case operation
                            Case 0, 3
                                _kind(i) = Kind.Union
                            Case 2, 8
                                _kind(i) = Kind.Intersect
                            Case Else
                                _kind(i) = Kind.Subtract
                        End Select
                        ' This weight still feeds widestRadius and widestHardUnion even when the operator is
                        ' dropped below.
                        _weight(i) = BlendWeight(operation, index(at + 1), index(at + 6), widestRadius, widestHardUnion)
                        If justFused Then
                            ' The fused primitive before it already carries the
                            ' operator's softness.
                            justFused = False
                            Continue For
                        End If
                        fuseSum += _weight(i)
                        blendMax = Math.Max(blendMax, _weight(i))
                End Select
                program.Add(i)
            Next
            _program = program.ToArray()
            ' Hard unions up to radius 0.2 and a widest radius of 0.4 give 0.5 + 0.4 = 0.9.
            _baseMargin = 2.5F * widestHardUnion + widestRadius
            ' The extra is capped at 2.5 times the widest blend radius. A blend radius of 0.4 caps
            ' it at 1.0, making the full margin 1.9 in that example.
            _fullMargin = _baseMargin + Math.Min(fuseSum, 2.5F * blendMax / 1.5F)
        End Sub

        ''' <summary>
        ''' The soft margin a blended operator or fused primitive adds; a hard union
        ''' adds none but records its radius.
        ''' </summary>
        Private Shared Function BlendWeight(operation As Integer, radius As Single, shape As Single, ByRef widest As Single, ByRef widestHardUnion As Single) As Single
            ' A radius that is zero, negative or NaN adds nothing and is not recorded. Operation 0
            ' with a non-blending shape is a hard union: its radius is recorded and its weight is
            ' 0. Fused primitives pass operation 0.
            If Not radius > 0 Then Return 0.0F
            widest = Math.Max(widest, radius)
            Dim blends = shape < 0.5F OrElse (shape > 2.5F AndAlso shape < 3.5F)
            If operation = 0 AndAlso Not blends Then
                widestHardUnion = Math.Max(widestHardUnion, radius)
                Return 0.0F
            End If
            Return 1.5F * radius
        End Function

        ''' <summary>
        ''' The tile lists for a view, or <c>Nothing</c> when there is nothing to bin
        ''' or the program could not be walked.
        ''' </summary>
        Public Function Build(view As TileView) As Integer()
            If _program.Length = 0 OrElse view.Width < 1 OrElse view.Height < 1 Then Return Nothing
            Return New Pass(Me, view).Run()
        End Function

        ''' <summary>
        ''' Reusable buffers for one parallel worker.
        ''' </summary>
        Private NotInheritable Class Scratch
            Public ReadOnly Starts As Integer()
            Public ReadOnly Live As Boolean()
            Public ReadOnly Group As Integer()
            Public ReadOnly Tile As Integer()

            Public Sub New(size As Integer)
                ' One past the program length; stack depth and output length never exceed the
                ' entries read.
                Starts = New Integer(size) {}
                Live = New Boolean(size) {}
                Group = New Integer(size) {}
                Tile = New Integer(size) {}
            End Sub
        End Class

        ''' <summary>
        ''' One pass for one view: precomputes each primitive's view-space centre and
        ''' reach and the planes through the tile edges.
        ''' </summary>
        Private NotInheritable Class Pass

            Private ReadOnly _scene As SceneTileBinner
            Private ReadOnly _tilesX As Integer
            Private ReadOnly _tilesY As Integer
            Private ReadOnly _x As Single()
            Private ReadOnly _y As Single()
            Private ReadOnly _z As Single()
            Private ReadOnly _reach As Single()
            Private ReadOnly _columnA As Single()
            Private ReadOnly _columnB As Single()
            Private ReadOnly _columnC As Single()
            Private ReadOnly _rowA As Single()
            Private ReadOnly _rowB As Single()
            Private ReadOnly _rowC As Single()

            Public Sub New(scene As SceneTileBinner, view As TileView)
                _scene = scene
                ' 1920 by 1080 gives 120 by 68 tiles; the last row reaches past the screen.
                _tilesX = CInt(Math.Ceiling(view.Width / TileSize))
                _tilesY = CInt(Math.Ceiling(view.Height / TileSize))

                ' The planes through each column and row edge of the tile grid.
                Dim ortho = view.OrthographicHalfHeight > 0
                Dim slope = If(ortho, view.OrthographicHalfHeight, view.TanHalfFov)
                ReDim _columnA(0 To _tilesX)
                ReDim _columnB(0 To _tilesX)
                ReDim _columnC(0 To _tilesX)
                For column = 0 To _tilesX
                    ' Edge position from −1 at column 0 to 1 at the screen's right edge, scaled to
                    ' a view-space slope; slope 1 and aspect 1.5 put column 0 at −1.5.
                    Dim outward = (2.0F * column * TileSize / view.Width - 1.0F) * slope * view.Aspect
                    SetPlane(ortho, outward, _columnA(column), _columnB(column), _columnC(column))
                Next
                ReDim _rowA(0 To _tilesY)
                ReDim _rowB(0 To _tilesY)
                ReDim _rowC(0 To _tilesY)
                For row = 0 To _tilesY
                    ' Rows run from +slope at the top downward, with view Up as positive y.
                    Dim outward = (1.0F - 2.0F * row * TileSize / view.Height) * slope
                    SetPlane(ortho, outward, _rowA(row), _rowB(row), _rowC(row))
                Next

                ' The view-space centre and reach of each primitive; the rest
                ' keep a reach of -1 and are never tested.
                Dim count = _scene._kind.Length
                ReDim _x(0 To count - 1)
                ReDim _y(0 To count - 1)
                ReDim _z(0 To count - 1)
                ReDim _reach(0 To count - 1)
                For i = 0 To count - 1
                    _reach(i) = -1.0F
                    If _scene._kind(i) <> Kind.Primitive OrElse _scene._radius(i) < 0.0F Then Continue For

                    Dim from = _scene._centre(i) - view.Position
                    _x(i) = Vector3.Dot(from, view.Right)
                    _y(i) = Vector3.Dot(from, view.Up)
                    _z(i) = Vector3.Dot(from, view.Forward)

                    ' A margin that keeps this test looser than the shader's own.
                    Dim length = from.Length() + _scene._radius(i)
                    Dim pixel = Math.Max(view.Epsilon, 0.0005F * Math.Min(300.0F, length))
                    ' Radius 1 at distance 10 gives length 11 and a pixel of 0.0055 when Epsilon
                    ' is smaller, so the reach is about 1.034.
                    _reach(i) = _scene._radius(i) * 1.001F + 6.0F * pixel + 0.0001F
                Next
            End Sub

            ''' <summary>
            ''' The plane through one tile edge: offset for an orthographic view,
            ''' tilted through the eye for a perspective one.
            ''' </summary>
            Private Shared Sub SetPlane(orthographic As Boolean, slope As Single, ByRef a As Single, ByRef b As Single, ByRef c As Single)
                ' Orthographic: the plane x = slope, with distance x − slope. Perspective: the
                ' plane through the eye where x = slope·z. Its normal is unit length so a·x + b·z
                ' is a signed distance, as the sphere test needs; slope 1 gives a = 0.707 and b =
                ' −0.707.
                If orthographic Then
                    a = 1.0F
                    b = 0.0F
                    c = -slope
                Else
                    Dim unit = 1.0F / Single.Sqrt(1.0F + slope * slope)
                    a = unit
                    b = -slope * unit
                    c = 0.0F
                End If
            End Sub

            ''' <summary>Bins every tile, one group of tiles per parallel iteration.</summary>
            Public Function Run() As Integer()
                Dim groupsX = (_tilesX + GroupSize - 1) \ GroupSize
                Dim groupsY = (_tilesY + GroupSize - 1) \ GroupSize
                Dim tiles = _tilesX * _tilesY
                Dim tileRecords As Integer() = New Integer(0 To tiles * TileValues - 1) {}
                Dim groupLists As Integer()() = New Integer(groupsX * groupsY - 1)() {}
                Dim groupLengths As Integer() = New Integer(0 To groupsX * groupsY - 1) {}
                Dim overflow = 0
                Dim programLength = _scene._program.Length
                Parallel.For(Of Scratch)(
                    0, groupsX * groupsY,
                    Function() New Scratch(programLength),
                    Function(group, state, scratch)
                        Dim x0 = (group Mod groupsX) * GroupSize
                        Dim y0 = (group \ groupsX) * GroupSize
                        Dim x1 = Math.Min(x0 + GroupSize, _tilesX)
                        Dim y1 = Math.Min(y0 + GroupSize, _tilesY)

                        Dim soft = 0.0F
                        ' The group prunes the whole program against its block of tiles; each tile
                        ' then walks only the group's survivors.
                        Dim length = Prune(_scene._program, programLength, scratch.Group, x0, x1, y0, y1, scratch, soft)
                        ' Any malformed walk stops all groups, and Build returns Nothing.
                        If length < 0 Then
                            Interlocked.Exchange(overflow, 1)
                            state.Stop()
                            Return scratch
                        End If

                        ' Grown by doubling below when the tiles need more.
                        Dim result(0 To Math.Max(TileSize, length * HeaderValues) - 1) As Integer
                        Dim at = 0
                        Dim offset = 0
                        Dim previous = -1
                        For tileY = y0 To y1 - 1
                            For tileX = x0 To x1 - 1
                                Dim count = 0
                                soft = 0.0F
                                If length > 0 Then count = Prune(scratch.Group, length, scratch.Tile, tileX, tileX + 1, tileY, tileY + 1, scratch, soft)
                                If count < 0 Then
                                    Interlocked.Exchange(overflow, 1)
                                    state.Stop()
                                    Return scratch
                                End If

                                Dim slot = (tileY * _tilesX + tileX) * TileValues
                                Dim [shared] = at
                                ' Only the tile just before, in row-major order within the group,
                                ' is compared. Two empty lists also match.
                                If count = previous AndAlso scratch.Tile.AsSpan(0, count).SequenceEqual(result.AsSpan(offset, count)) Then
                                    ' Identical to the last tile written: share its
                                    ' list rather than store it twice.
                                    [shared] = offset
                                Else
                                    If at + count > result.Length Then
                                        Array.Resize(result, Math.Max(result.Length * 2, at + count))
                                    End If
                                    Array.Copy(scratch.Tile, 0, result, at, count)
                                    at += count
                                End If
                                offset = [shared]
                                previous = count
                                ' Relative to the group's block; the merge adds the block's start.
                                tileRecords(slot) = [shared]
                                tileRecords(slot + 1) = count
                                tileRecords(slot + 2) = BitConverter.SingleToInt32Bits(soft)
                            Next
                        Next

                        groupLists(group) = result
                        ' Only the first at words of result are copied into the merge.
                        groupLengths(group) = at
                        Return scratch
                    End Function,
                    Sub(scratch)
                        ' Nothing to merge: each group wrote its own slots.
                    End Sub)
                ' Reached only when no group stopped, so every groupLists entry is filled.
                If overflow <> 0 Then Return Nothing

                ' Concatenate the groups' blocks in order and shift each tile's
                ' offset by the start of its group's block.
                Dim blockStart = HeaderValues + tileRecords.Length
                ' Tiles across, tiles down, tile size and a spare word left zero, three words per
                ' tile, then the groups' lists in group order. For 2 by 1 tiles the lists start at
                ' 4 + 6 = 10.
                Dim merged As Integer() = New Integer(0 To blockStart + groupLengths.Sum() - 1) {}
                merged(0) = _tilesX
                merged(1) = _tilesY
                merged(2) = TileSize
                Array.Copy(tileRecords, 0, merged, HeaderValues, tileRecords.Length)
                For group = 0 To groupLists.Length - 1
                    Array.Copy(groupLists(group), 0, merged, blockStart, groupLengths(group))

                    Dim left = (group Mod groupsX) * GroupSize
                    Dim top = (group \ groupsX) * GroupSize
                    For row = top To Math.Min(top + GroupSize, _tilesY) - 1
                        For column = left To Math.Min(left + GroupSize, _tilesX) - 1
                            ' Shared offsets point inside the same block, so one shift serves them
                            ' too.
                            merged(HeaderValues + (row * _tilesX + column) * TileValues) += blockStart
                        Next
                    Next
                    blockStart += groupLengths(group)
                Next
                Return merged
            End Function

            ''' <summary>
            ''' Walks the program for a block of tiles, widening the margin until it
            ''' covers the blends that survive or reaches the full margin.
            ''' </summary>
            Private Function Prune(source As Integer(), sourceCount As Integer, target As Integer(), x0 As Integer, x1 As Integer, y0 As Integer, y1 As Integer, scratch As Scratch, ByRef margin As Single) As Integer
                ' The final margin goes back through margin and is stored with the tile.
                margin = _scene._baseMargin
                While True
                    Dim blends = 0.0F
                    Dim count = Walk(source, sourceCount, target, x0, x1, y0, y1, scratch, margin, blends)
                    ' Stops when the walk fails, when the margin already covers the base plus the
                    ' surviving blends, or once it has hit the full margin. Otherwise the margin
                    ' rises on every retry, at least 1.5 times once above zero and never past the
                    ' cap, so the loop ends.
                    If count < 0 OrElse _scene._baseMargin + blends <= margin OrElse margin >= _scene._fullMargin Then Return count
                    margin = Math.Min(Math.Max(_scene._baseMargin + blends, margin * 1.5F), _scene._fullMargin)
                End While
            End Function

            ''' <summary>
            ''' Interprets the program for one block of tiles and writes the entries
            ''' that survive, fused ones flagged with <c>Fused</c>; returns -1 when
            ''' the program is malformed.
            ''' </summary>
            Private Function Walk(source As Integer(), sourceCount As Integer, target As Integer(), x0 As Integer, x1 As Integer, y0 As Integer, y1 As Integer, scratch As Scratch, margin As Single, ByRef blends As Single) As Integer
                Dim kinds As Kind() = _scene._kind
                Dim weights As Single() = _scene._weight
                Dim starts = scratch.Starts
                Dim live = scratch.Live
                Dim leftA = _columnA(x0), leftB = _columnB(x0), leftC = _columnC(x0)
                Dim rightA = _columnA(x1), rightB = _columnB(x1), rightC = _columnC(x1)
                Dim topA = _rowA(y0), topB = _rowB(y0), topC = _rowC(y0)
                Dim bottomA = _rowA(y1), bottomB = _rowB(y1), bottomC = _rowC(y1)
                Dim halo = margin * 1.01F

                Dim output = 0
                Dim depth = 0
                ' A stack machine over the postfix program. Each stack slot keeps where its
                ' operand's output starts and whether it can still reach the block. A culled
                ' operand has written nothing past its start, so dropping it is a rollback of
                ' output. The output is again a postfix program, which lets each tile walk its
                ' group's list.
                For item = 0 To sourceCount - 1
                    Dim entry = source(item)
                    Dim index As Integer = entry And Integer.MaxValue
                    Select Case kinds(index)
                        Case Kind.Primitive
                            Dim excluded = False
                            Dim reach = _reach(index)
                            If reach >= 0.0F Then
                                reach += halo
                                Dim x As Single = _x(index), z As Single = _z(index)
                                ' Sphere against the tile frustum: behind the eye, beyond the left
                                ' edge plane, or beyond the right one. y is read only when these
                                ' pass.
                                If -z > reach OrElse -(leftA * x + leftB * z + leftC) > reach OrElse rightA * x + rightB * z + rightC > reach Then
                                    excluded = True
                                Else
                                    Dim y As Single = _y(index)
                                    excluded = topA * y + topB * z + topC > reach OrElse -(bottomA * y + bottomB * z + bottomC) > reach
                                End If
                            End If

                            If entry < 0 Then
                                ' A fused entry with no operand below it is malformed.
                                If depth < 1 Then Return -1
                                If excluded Then Continue For
                                If live(depth - 1) Then
                                    ' A fused primitive joins the live operand it
                                    ' follows, and its blend widens the margin.
                                    target(output) = entry
                                    output += 1
                                    blends += weights(index)
                                    Continue For
                                End If
                                ' A culled fused primitive is skipped. When the operand below is
                                ' culled, the fused primitive replaces it and is written below
                                ' unflagged, as a plain primitive.
                                starts(depth - 1) = output
                                live(depth - 1) = True
                            Else
                                starts(depth) = output
                                live(depth) = Not excluded
                                depth += 1
                                If excluded Then Continue For
                            End If

                            target(output) = index
                            output += 1

                        Case Kind.DomainBegin
                            ' A domain is copied whole, from its begin to the
                            ' matching end, and kept live.
                            starts(depth) = output
                            live(depth) = True
                            depth += 1
                            ' Nesting is counted so an inner end does not close this domain. Flags
                            ' stay on the copied entries and nothing inside is culled, but
                            ' operators and fused primitives inside add their blends. A domain
                            ' with no matching end fails the walk.
                            Dim nesting = 0
                            Do
                                entry = source(item)
                                index = entry And Integer.MaxValue
                                target(output) = entry
                                output += 1
                                If kinds(index) = Kind.DomainBegin Then
                                    nesting += 1
                                ElseIf kinds(index) = Kind.DomainEnd Then
                                    nesting -= 1
                                ElseIf kinds(index) <> Kind.Primitive OrElse entry < 0 Then
                                    blends += weights(index)
                                End If
                                ' Resumes the outer loop after the domain's last entry.
                                If nesting = 0 Then Continue For
                                item += 1
                            Loop While item < sourceCount
                            Return -1

                        Case Kind.DomainEnd
                            Return -1

                        Case Else
                            ' An operator needs two operands.
                            If depth < 2 Then Return -1
                            Dim left = depth - 2, right = depth - 1
                            If live(left) AndAlso live(right) Then
                                target(output) = index
                                output += 1
                                blends += weights(index)
                            ElseIf kinds(index) = Kind.Union Then
                                live(left) = live(left) OrElse live(right)
                            ElseIf kinds(index) = Kind.Intersect OrElse Not live(left) Then
                                output = starts(left)
                                live(left) = False
                            End If
                            depth -= 1
                    End Select
                Next
                ' A well-formed program leaves exactly one operand.
                Return If(depth = 1, output, -1)
            End Function
        End Class
    End Class

End Namespace
