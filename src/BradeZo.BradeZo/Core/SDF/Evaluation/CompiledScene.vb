' Evaluates a compiled signed-distance scene by running a postfix field stack program: each body
' instruction pushes a surface sample, each operation pops two samples and pushes their
' combination, and Begin/End domain pairs wrap a group whose body is re-run once for each fold
' choice that holds the point, keeping the nearest result. The constructor validates stack
' balance, nesting and limits, loads height maps, and measures loose bounds and outline reach.
' These passes write Height, HeightProbe, TaperReach, TwistReach and OutlineReach onto the shared
' instruction objects, so Evaluate depends on the constructor having run them first. Evaluate
' keeps a program counter, a sample stack and one frame per open group, and jumps back to a
' group's start while EnterCopy finds another copy.
Imports System.Numerics
Imports BradeZo.BradeZo.Core.Scene.SceneGraph
Imports BradeZo.BradeZo.Core.SDF
Imports BradeZo.BradeZo.Utils.Math

Namespace Core.SDF.Evaluation

    Public NotInheritable Class CompiledScene
        Implements ISdf

        ''' <summary>
        ''' Checked in the constructor; a longer program throws NotSupportedException.
        ''' </summary>
        Public Const MaximumInstructions As Integer = 4096

        ''' <summary>
        ''' Upper bound for RequiredStackDepth, because Evaluate allocates a sample array of that
        ''' length on every call.
        ''' </summary>
        Public Const MaximumStackDepth As Integer = 64

        Public Property Lights As IReadOnlyList(Of SceneLight) = Array.Empty(Of SceneLight)

        ''' <summary>
        ''' Cameras of the scene.
        ''' </summary>
        Public Property Cameras As IReadOnlyList(Of SceneCamera) = Array.Empty(Of SceneCamera)

        ''' <summary>
        ''' Mesh bodies of the scene.
        ''' </summary>
        Public Property Meshes As IReadOnlyList(Of SceneMesh) = Array.Empty(Of SceneMesh)

        ''' <summary>
        ''' Program in postfix order, copied from the constructor's sequence. The FieldInstruction
        ''' objects inside it are still written to by the constructor's passes.
        ''' </summary>
        Private ReadOnly _instructions As FieldInstruction()

        ''' <summary>
        ''' Bounds supplied by the caller and returned unchanged by GetBounds; kept separate from
        ''' LooseBounds.
        ''' </summary>
        Private ReadOnly _bounds As BoundingBox

        ''' <summary>
        ''' Indexed by an instruction's PrimitiveId.
        ''' </summary>
        Public ReadOnly Property PrimitiveNodeIds As IReadOnlyList(Of Guid)

        ''' <summary>
        ''' Tool of the plain body with that PrimitiveId, or 0 when no such body exists; when ids
        ''' repeat, the last instruction wins.
        ''' </summary>
        Public ReadOnly Property PrimitiveTools As IReadOnlyList(Of Integer)

        ''' <summary>
        ''' Peak number of samples on the evaluation stack. Domain markers do not change it, because
        ''' a whole group leaves exactly one sample behind.
        ''' </summary>
        Public ReadOnly Property RequiredStackDepth As Integer

        ''' <summary>
        ''' Cap on Begin nesting; it also bounds the length of the frame array in Evaluate.
        ''' </summary>
        Public Const MaximumDomainDepth As Integer = 8

        ''' <summary>
        ''' Peak Begin nesting; 0 means the program has no groups and Evaluate allocates no frames.
        ''' </summary>
        Private ReadOnly _domainDepth As Integer

        ''' <summary>
        ''' Cache for LooseBounds. It is filled in the constructor when groups exist, and otherwise
        ''' on first read.
        ''' </summary>
        Private _looseBounds As BoundingBox
        Private _looseMeasured As Boolean

        ''' <summary>
        ''' The loose world extent of the geometry, widened by blend margins;
        ''' measured lazily.
        ''' </summary>
        Friend ReadOnly Property LooseBounds As BoundingBox
            Get
                If Not _looseMeasured Then MeasureLooseBounds()
                Return _looseBounds
            End Get
        End Property

        ''' <summary>
        ''' Walks the program once with a stack of saved (box, blend margin, complete) states, one
        ''' per open group. Bodies union their world bounds, operations add to one running blend
        ''' margin, and an End folds the group's box into the outer one. As a side effect it stores
        ''' TaperReach and TwistReach on every group instruction that has finite contents, and
        ''' EnterCopy needs these.
        ''' </summary>
        Private Sub MeasureLooseBounds()
            Dim geometry As BoundingBox = BoundingBox.Empty
            Dim blendMargin As Single = 0.0F
            Dim complete As Boolean = True
            Dim saved As New Stack(Of (BoundingBox, Single, Boolean))()

            For Each instruction As FieldInstruction In _instructions
                ' The margin is not reset inside a group; the End subtracts the value saved at
                ' Begin, so only blends inside the group widen it.
                If instruction.Domain = DomainKind.Begin Then
                    saved.Push((geometry, blendMargin, complete))
                    geometry = BoundingBox.Empty : complete = True
                ElseIf instruction.Domain = DomainKind.End Then
                    ' Carry the group's contents out through its instance
                    ' transform, deformation extent and skin into the outer box.
                    Dim group As FieldInstruction = _instructions(instruction.DomainStart)
                    Dim outer As (BoundingBox, Single, Boolean) = saved.Pop()
                    Dim taperReach, twistReach As Vector3
                    ' Any unbounded body inside the group leaves the outer box unchanged and marks
                    ' the whole result incomplete.
                    If complete AndAlso geometry.IsFinite Then
                        ' Example: margin 0.5 at Begin and 0.8 at End expands the group's box by
                        ' 0.3 in world space, maps it into group space, then widens it by the
                        ' group's SelfOffset.
                        Dim measured As BoundingBox = BoundingBox.TransformAABB(
                            geometry.Expanded(blendMargin - outer.Item2), group.Inverse).Expanded(group.SelfOffset)
                        Dim interiorStretch As BoundingBox = group.Deformation.Extent(measured,
                            taperReach, twistReach)
                        ' Read back later by EnterCopy and Straighten during Evaluate.
                        group.TaperReach = taperReach
                        group.TwistReach = twistReach
                        Dim worldBox As BoundingBox =
                            BoundingBox.TransformAABB(interiorStretch, group.World)
                        If group.Skin IsNot Nothing Then
                            worldBox = group.Skin.Bounds(worldBox)
                        End If
                        If Not worldBox.IsFinite Then complete = False
                        geometry = BoundingBox.Union(outer.Item1, worldBox)
                        ' The box stays complete only if the state saved at Begin was also
                        ' complete.
                        complete = complete AndAlso outer.Item3
                    Else
                        geometry = outer.Item1 : complete = False
                    End If
                ElseIf instruction.IsOperation Then
                    ' Example: BlendRadius 0.2 and EdgeSoftness 0.04 add 1.25 × 0.24 = 0.3.
                    blendMargin += 1.25F * (instruction.BlendRadius + instruction.EdgeSoftness)
                Else
                    Dim bounds As BoundingBox = instruction.WorldBounds()
                    If bounds.IsFinite Then
                        geometry = BoundingBox.Union(geometry, bounds)
                    Else
                        complete = False
                    End If
                End If
            Next

            ' Any unbounded part makes the whole extent Unbounded; otherwise the union grows by
            ' the total blend margin.
            _looseBounds = If(complete AndAlso geometry.IsFinite, geometry.Expanded(blendMargin), BoundingBox.Unbounded)
            _looseMeasured = True
        End Sub

        ''' <summary>
        ''' Moves the frame to the next fold choice that holds its local point
        ''' and sets the point to that copy in world space. Returns false when
        ''' no further choice holds the point.
        ''' </summary>
        Private Shared Function EnterCopy(group As FieldInstruction, ByRef frame As DomainFrame,
                                          ByRef point As Vector3) As Boolean
            ' Continues from frame.Choice + 1, so a fresh frame with Choice -1 starts at choice 0,
            ' and each later call tries only the choices after the last one entered.
            Dim deformation As PrimitiveDeformation = group.Deformation
            Dim localPoint As Vector3
            For choice As Integer = frame.Choice + 1 To deformation.FoldChoices - 1
                If deformation.Fold(frame.Local, choice, localPoint) Then
                    frame.Choice = choice
                    ' Factor restarts from the skin's slack for each copy, then Straighten adjusts
                    ' it.
                    frame.Factor = frame.Slack
                    frame.Plain = deformation.Straighten(localPoint, group.TaperReach,
                        group.TwistReach, frame.Factor)
                    ' The caller's point becomes the straightened copy mapped back to world space,
                    ' so the group's bodies evaluate in world coordinates.
                    point = Vector3.Transform(frame.Plain, group.World)
                    Return True
                End If
            Next
            ' When no choice holds the point, the frame and the point are left untouched.
            Return False
        End Function

        ''' <summary>
        ''' Carries a distance measured inside a group out to world units,
        ''' applying the group's onion layers, offset and deformation
        ''' displacement.
        ''' </summary>
        Private Shared Function GroupDistance(group As FieldInstruction, distance As Single,
                                              frame As DomainFrame) As Single
            ' Works in group units and multiplies DistanceScale back in at the end.
            distance /= group.DistanceScale
            If group.SelfOnion Then
                ' Example: spacing 0.2, three layers, distance -0.45 gives round(2.25) = 2,
                ' clamped to [0, 2], so the result is |-0.45 + 0.4| = 0.05 minus SelfOffset.
                Dim layer As Single = Math.Clamp(Single.Round(-distance / group.OnionLayerSpacing), 0.0F,
                                                 CType(group.OnionLayerCount - 1, Single))
                distance = Single.Abs(distance + layer * group.OnionLayerSpacing) - group.SelfOffset
            Else
                distance -= group.SelfOffset
            End If
            Dim factor As Single = frame.Factor
            distance += group.Deformation.Displacement(frame.Plain, factor)
            Return distance * factor * group.DistanceScale
        End Function

        ''' <summary>
        ''' Closure handed to the height map. It calls GeometryDistance, which never applies the
        ''' height map itself, so probing cannot recurse.
        ''' </summary>
        Private Function WorldProbe(instruction As FieldInstruction) As Func(Of Vector3, Single)
            Return Function(at As Vector3) GeometryDistance(instruction, at)
        End Function

        Private Function GeometryDistance(instruction As FieldInstruction, point As Vector3) As Single
            Dim local As Vector3 = Vector3.Transform(point, instruction.Inverse)
            Dim deformation As PrimitiveDeformation = instruction.Deformation
            ' Fast path for height-mapped boxes that have no other shaping. It computes a
            ' world-unit box distance directly, so non-uniform scale does not distort the distance
            ' the height map displaces.
            If instruction.Height IsNot Nothing AndAlso
               instruction.Primitive = SceneNode.PrimitiveType.Box AndAlso
               deformation.IsNone AndAlso Not instruction.SelfOnion AndAlso
               instruction.SelfOffset = 0.0F AndAlso Not HasElongation(instruction.Elongation) Then
                Dim back As Matrix4x4 = instruction.Inverse
                ' The columns of Inverse are the gradients of local x, y and z with respect to
                ' world space, so their lengths are the inverse world scales.
                Dim axisX As New Vector3(back.M11, back.M21, back.M31)
                Dim axisY As New Vector3(back.M12, back.M22, back.M32)
                Dim axisZ As New Vector3(back.M13, back.M23, back.M33)
                Dim scaleX As Single = axisX.Length()
                Dim scaleY As Single = axisY.Length()
                Dim scaleZ As Single = axisZ.Length()
                axisX /= scaleX : axisY /= scaleY : axisZ /= scaleZ
                ' Used only when the three axes are orthogonal within 1e-5; a skewed box falls
                ' through to the general path below.
                If Single.Abs(Vector3.Dot(axisX, axisY)) < 0.00001F AndAlso
                   Single.Abs(Vector3.Dot(axisX, axisZ)) < 0.00001F AndAlso
                   Single.Abs(Vector3.Dot(axisY, axisZ)) < 0.00001F Then
                    ' Example: a box of size 2 with world scale 2 gives an inverse scale of 0.5; a
                    ' world point at x = 3 has local x = 1.5, so q.x = (1.5 − 1) / 0.5 = 1, one
                    ' world unit outside the box's half-extent of 2.
                    Dim q As Vector3 =
                        (Vector3.Abs(local) - New Vector3(instruction.Parameters(0),
                            instruction.Parameters(1), instruction.Parameters(2)) * 0.5F) / New Vector3(scaleX, scaleY, scaleZ)
                    ' Exterior length plus the clamped largest component, which gives the negative
                    ' interior distance.
                    Return Vector3.Max(q, Vector3.Zero).Length() + Single.Min(Single.Max(q.X, Single.Max(q.Y, q.Z)), 0.0F)
                End If
            End If
            ' Without deformation there is one copy, and DistanceScale turns local units into
            ' world units.
            If deformation.IsNone Then
                Return PlainDistance(instruction, local) * instruction.DistanceScale
            End If
            ' Take the least distance over every fold choice that holds the point.
            Dim result As Single = Single.PositiveInfinity
            Dim folded As Vector3
            For choice As Integer = 0 To deformation.FoldChoices - 1
                If deformation.Fold(local, choice, folded) Then
                    ' Each choice starts from factor 1, because Straighten may change it for that
                    ' copy only.
                    Dim factor As Single = 1.0F
                    folded = deformation.Straighten(folded, instruction.TaperReach, instruction.TwistReach, factor)
                    Dim soft As Single = PlainDistance(instruction, folded)
                    result = Single.Min(result, (soft + deformation.Displacement(folded, factor)) * factor)
                End If
            Next
            Return result * instruction.DistanceScale
        End Function

        Private Function PlainDistance(instruction As FieldInstruction, local As Vector3) As Single
            ' Elongation clamps |local| − amount at zero, stretching the shape's centre into a
            ' slab.
            Dim shapePoint As Vector3 = If(HasElongation(instruction.Elongation),
                                           ElongatedPoint(local, instruction.Elongation), local)
            ' The sweep, text and revolution shapes take precedence in that order; all other
            ' primitives go to the catalog distance.
            Dim distance As Single = If(
                instruction.Sweep IsNot Nothing, instruction.Sweep.Distance(shapePoint, instruction.OutlineReach),
                If(
                instruction.Text IsNot Nothing, instruction.Text.Distance(shapePoint),
                If(PrimitiveCatalog.IsRevolution(instruction.Primitive),
                   ProfileMath.ProfileSolidDistance(instruction.Primitive, shapePoint,
                       instruction.Parameters, instruction.RevolutionAngleDegrees),
                FieldMath.PrimitiveDistance(instruction.Primitive, shapePoint, instruction.Parameters))))
            ' Adds back the interior depth that the clamp in ElongatedPoint discarded, so points
            ' deep inside stay negative.
            If HasElongation(instruction.Elongation) Then
                Dim inside As Vector3 = Vector3.Abs(local) - instruction.Elongation
                distance += Single.Min(Single.Max(inside.X, Single.Max(inside.Y, inside.Z)), 0.0F)
            End If
            ' Same onion layering as GroupDistance, applied in the body's own units.
            If instruction.SelfOnion Then
                Dim layer As Single = Math.Clamp(Single.Round(-distance / instruction.OnionLayerSpacing), 0.0F, CType(instruction.OnionLayerCount - 1, Single))
                Return Single.Abs(distance + layer * instruction.OnionLayerSpacing) - instruction.SelfOffset
            End If
            Return distance - instruction.SelfOffset
        End Function

        Friend Sub New(instructions As IEnumerable(Of FieldInstruction), ids As IEnumerable(Of Guid), bounds As BoundingBox)
            _instructions = instructions.ToArray()
            PrimitiveNodeIds = Array.AsReadOnly(ids.ToArray())
            ' Sized to the id list; bodies whose PrimitiveId falls outside it are ignored, and
            ' group markers are skipped.
            Dim tools(PrimitiveNodeIds.Count - 1) As Integer
            For Each instruction As FieldInstruction In _instructions
                If Not instruction.IsOperation AndAlso instruction.Domain = DomainKind.None AndAlso instruction.PrimitiveId >= 0 AndAlso
                   instruction.PrimitiveId < tools.Length Then tools(instruction.PrimitiveId) = instruction.Tool
                ' A height map is loaded only when the material reaches above zero, and the probe
                ' is attached only when loading returned a map.
                If instruction.Material IsNot Nothing AndAlso instruction.Material.HeightReach > 0.0F Then
                    instruction.Height = HeightMap.Load(instruction.Material.Map(TextureSlot.Height))
                    If instruction.Height IsNot Nothing Then instruction.HeightProbe = WorldProbe(instruction)
                End If
            Next
            PrimitiveTools = Array.AsReadOnly(tools)
            _bounds = bounds
            ' Validates the program by simulating depths. depth counts samples and groups counts
            ' open Begin markers, which are tracked apart from the samples.
            Dim depth As Integer = 0
            Dim groups As Integer = 0
            For Each instruction As FieldInstruction In _instructions
                If instruction.Domain <> DomainKind.None Then
                    groups += If(instruction.Domain = DomainKind.Begin, 1, -1)
                    ' An End before any Begin, or an End with no sample to close over, is
                    ' rejected.
                    If groups < 0 OrElse (instruction.Domain = DomainKind.End AndAlso depth < 1) Then Throw New ArgumentException("Invalid field stack program.")
                    _domainDepth = Math.Max(_domainDepth, groups)
                Else
                    depth += If(instruction.IsOperation, -1, 1)
                    ' After its pop, an operation must leave at least one sample, which proves two
                    ' operands existed. Example: A B op gives depths 1, 2, 1, so
                    ' RequiredStackDepth is 2.
                    If instruction.IsOperation AndAlso depth < 1 Then Throw New ArgumentException("Invalid field stack program.")
                    RequiredStackDepth = Math.Max(RequiredStackDepth, depth)
                End If
            Next
            If _instructions.Length > MaximumInstructions OrElse RequiredStackDepth > MaximumStackDepth OrElse _domainDepth > MaximumDomainDepth Then Throw New NotSupportedException("Scene exceeds supported instruction/stack limits.")
            ' A non-empty program must end with one sample and no open group; an empty program
            ' passes.
            If _instructions.Length > 0 AndAlso (depth <> 1 OrElse groups <> 0) Then Throw New ArgumentException("Incomplete field stack program.")
            ' Measured eagerly when groups exist, so TaperReach and TwistReach are set before the
            ' first Evaluate.
            If _domainDepth > 0 Then MeasureLooseBounds()
            MeasureOutlineReach()
        End Sub

        ''' <summary>
        ''' Measures each body's outline reach: its own offset and onion
        ''' thickness, plus the blend margins of the operations and the
        ''' outlines of the groups that take it in, in the body's distance units.
        ''' </summary>
        Private Sub MeasureOutlineReach()
            ' Reach per instruction index, in world units until the final conversion.
            Dim reach(_instructions.Length - 1) As Single
            ' Positive offset plus onion depth (layer count × |spacing|); a negative offset
            ' contributes nothing.
            Dim measure = Function(instruction As FieldInstruction) MathF.Max(instruction.SelfOffset, 0.0F) +
                    If(instruction.SelfOnion,
                       MathF.Max(CType(instruction.OnionLayerCount, Single), 0.0F) * MathF.Abs(instruction.OnionLayerSpacing), 0.0F)
            ' Mirrors the evaluation stack: each entry lists the body indices that feed that stack
            ' sample. Begin pushes nothing here.
            Dim live As New List(Of List(Of Integer))()
            Dim domains As New Stack(Of FieldInstruction)()
            For index As Integer = 0 To _instructions.Length - 1
                Dim instruction As FieldInstruction = _instructions(index)
                If instruction.Domain = DomainKind.Begin Then
                    domains.Push(instruction)
                ElseIf instruction.Domain = DomainKind.End Then
                    ' At an End, the group's own offset and onion add to every body in the top
                    ' entry, which holds the group's result.
                    Dim group As FieldInstruction = If(domains.Count > 0, domains.Pop(), Nothing)
                    If group IsNot Nothing AndAlso live.Count > 0
                        ' The group's own outline adds to the reach of every
                        ' body in the innermost live operand.
                        Dim outline As Single = measure(group)
                        For Each include As Integer In live(live.Count - 1)
                            reach(include) += outline
                        Next
                    End If
                ElseIf instruction.IsOperation Then
                    If live.Count >= 2 Then
                        ' The left set is reused as the merged set after the right set is
                        ' appended, just as the operation leaves one sample behind.
                        Dim rightSet As List(Of Integer) = live(live.Count - 1), leftSet As List(Of Integer) = live(live.Count - 2)
                        live.RemoveRange(live.Count - 2, 2) : leftSet.AddRange(rightSet)
                        ' A blend widens the reach of every body in both operands.
                        Dim advance As Single = 1.25F * (MathF.Max(instruction.BlendRadius, 0.0F) + MathF.Max(instruction.EdgeSoftness, 0.0F))
                        If advance > 0.0F Then
                            For Each member As Integer In leftSet : reach(member) += advance : Next
                        End If
                        live.Add(leftSet)
                    End If
                Else
                    reach(index) = measure(instruction)
                    live.Add(New List(Of Integer)({index}))
                End If
            Next
            For index As Integer = 0 To _instructions.Length - 1
                Dim instruction As FieldInstruction = _instructions(index)
                If Not instruction.IsOperation AndAlso instruction.Domain = DomainKind.None Then
                    ' Divides by DistanceScale into the body's own units, because Sweep.Distance
                    ' works there; a non-positive scale or non-finite reach gives 0.
                    instruction.OutlineReach = If(instruction.DistanceScale > 0.0F AndAlso Single.IsFinite(reach(index)),
                                                  reach(index) / instruction.DistanceScale, 0.0F)
                End If
            Next
        End Sub

        ''' <summary>
        ''' Runs the field stack program at <paramref name="point"/> and returns
        ''' the surface sample left on the stack.
        ''' </summary>
        Public Function Evaluate(point As Vector3) As SurfaceSample
            ' An empty program reports an infinitely distant miss with PrimitiveId -1.
            If _instructions.Length = 0 Then Return New SurfaceSample(Single.PositiveInfinity, -1, False)
            ' Stack and frames are allocated per call, so calls share no evaluation state.
            Dim stack(RequiredStackDepth - 1) As SurfaceSample
            Dim frames As DomainFrame() = If(_domainDepth = 0, Nothing, New DomainFrame(_domainDepth - 1) {})
            Dim depth As Integer = 0
            Dim groups As Integer = 0
            ' The counter is pre-incremented; an End sets it to DomainStart, so the next step is
            ' the first instruction after Begin, and the group body reruns without creating a new
            ' frame.
            Dim pc As Integer = -1
            While pc < _instructions.Length - 1
                pc += 1
                Dim instruction As FieldInstruction = _instructions(pc)
                If instruction.Domain = DomainKind.Begin Then
                    Dim slack As Single = 1.0F
                    ' The skin warp gives the point used for folding and a slack factor; Outer
                    ' keeps the unwarped point for restoring at End.
                    Dim local As Vector3 = If(instruction.Skin Is Nothing, point, instruction.Skin.Warp(point, slack))
                    frames(groups) = New DomainFrame With {
                        .Outer = point, .Local = Vector3.Transform(local, instruction.Inverse),
                        .Choice = -1, .Slack = slack, .Best = New SurfaceSample(Single.PositiveInfinity, -1, False)}
                    ' The return value is not checked here, so the group body runs at least once.
                    EnterCopy(instruction, frames(groups), point)
                    groups += 1
                ElseIf instruction.Domain = DomainKind.End Then
                    Dim group As FieldInstruction = _instructions(instruction.DomainStart)
                    ' The group's body has left exactly one sample on top of the stack.
                    Dim inner As SurfaceSample = stack(depth - 1)
                    Dim measured As Single = GroupDistance(group, inner.Distance, frames(groups - 1))
                    ' Keeps the nearest copy's distance together with that copy's id and cut flag.
                    If measured < frames(groups - 1).Best.Distance Then
                        frames(groups - 1).Best = New SurfaceSample(measured, inner.PrimitiveId, inner.IsCut)
                    End If
                    If EnterCopy(group, frames(groups - 1), point) Then
                        ' Drops this copy's sample and rewinds to run the body for the next copy.
                        depth -= 1 : pc = instruction.DomainStart
                    Else
                        ' The best copy replaces the group's sample, and the point returns to the
                        ' unwarped outer position.
                        stack(depth - 1) = frames(groups - 1).Best
                        point = frames(groups - 1).Outer : groups -= 1
                    End If
                ElseIf Not instruction.IsOperation Then
                    ' Uses the current point, which is a copy position while inside a group.
                    Dim distance As Single = GeometryDistance(instruction, point)
                    If instruction.Height IsNot Nothing Then
                        Dim heightSlack As Single = 1.0F
                        ' Height displacement works on the undisplaced distance and may shrink
                        ' heightSlack to keep marching steps conservative.
                        distance = instruction.Height.Displace(instruction.Material, point,
                            distance, instruction.HeightProbe, instruction.TextureProjection,
                            instruction.DistanceScale, heightSlack)
                        distance *= heightSlack
                    End If
                    stack(depth) = New SurfaceSample(distance, instruction.PrimitiveId, False) : depth += 1
                Else
                    ' The left operand sits deeper on the stack than the right one.
                    Dim right As SurfaceSample = stack(depth - 1), left As SurfaceSample = stack(depth - 2), combined As Boolean : depth -= 1
                    Dim result As Single, sample As SurfaceSample, carriesCut As Boolean
                    If FieldMath.IsDetail(instruction.Operation) Then
                        result = FieldMath.Combine(left.Distance, right.Distance, instruction.Operation,
                                 instruction.BlendRadius, instruction.BlendShape,
                                 instruction.BlendSteps, instruction.EdgeSoftness)
                        ' Paint takes the right operand's id only where that operand is inside;
                        ' otherwise the left operand's id stays.
                        sample = If(instruction.Operation = SceneNode.BooleanMode.Paint AndAlso
                                    right.Distance < 0.0F, right, left)
                        ' The result counts as cut when it reaches beyond the
                        ' trusted share of the base distance.
                        Dim trustLimit As Single = left.Distance *
                            FieldMath.DetailSafety(instruction.EdgeSoftness, instruction.BlendShape)
                        stack(depth - 1) = New SurfaceSample(result, sample.PrimitiveId, left.IsCut OrElse result > trustLimit)
                    Else
                        If instruction.Operation = SceneNode.BooleanMode.SymmetricDifference Then
                            Dim nearer As SurfaceSample = If(left.Distance <= right.Distance, left, right),
                                farther As SurfaceSample = If(left.Distance >= right.Distance, left, right)
                            ' Example: left 0.3 and right -0.1 give -0.1 ≥ -0.3, so the nearer
                            ' sample is used; left -0.5 and right 0.2 give -0.5 < -0.2, so the
                            ' farther sample is used with its cut flag inverted.
                            combined = MathF.Min(left.Distance, right.Distance) >= -MathF.Max(left.Distance, right.Distance)
                            sample = If(combined, nearer, farther)
                            carriesCut = sample.IsCut Xor Not combined
                        Else
                            ' Subtract compares the left operand against the negated cutter. Union
                            ' keeps left when it is not farther; every other mode keeps left when
                            ' it is not nearer.
                            Dim subtrahend As Single = If(instruction.Operation = SceneNode.BooleanMode.Subtract, -right.Distance, right.Distance)
                            combined = If(instruction.Operation = SceneNode.BooleanMode.Union, left.Distance <= subtrahend, left.Distance >= subtrahend)
                            sample = If(combined, left, right) : carriesCut = sample.IsCut
                            ' When the cutter's surface wins a subtraction, its inside and outside
                            ' swap, so its cut flag flips.
                            If Not combined AndAlso instruction.Operation = SceneNode.BooleanMode.Subtract Then carriesCut = Not carriesCut
                        End If
                        ' Distance comes from Combine with softness 0; the id and cut flag come
                        ' from the chosen operand.
                        stack(depth - 1) = New SurfaceSample(FieldMath.Combine(left.Distance, right.Distance, instruction.Operation, instruction.BlendRadius, instruction.BlendShape, instruction.BlendSteps, 0.0F), sample.PrimitiveId, carriesCut)
                    End If
                End If
            End While
            ' Constructor validation guarantees exactly one sample remains at the bottom of the
            ' stack.
            Return stack(0)
        End Function

        ''' <summary>Distance-only sugar over <see cref="Evaluate"/>.</summary>
        Public Function GetDistance(point As Vector3) As Single Implements ISdf.GetDistance
            Return Evaluate(point).Distance
        End Function

        Public Function GetBounds() As BoundingBox Implements ISdf.GetBounds
            ' Returns the bounds given at construction, not the blend-widened LooseBounds.
            Return _bounds
        End Function

        Private Shared Function HasElongation(value As Vector3) As Boolean
            ' Only positive components count; zero or negative elongation is treated as none.
            Return value.X > 0.0F OrElse value.Y > 0.0F OrElse value.Z > 0.0F
        End Function

        Private Shared Function ElongatedPoint(point As Vector3, amount As Vector3) As Vector3
            Return Vector3.Max(Vector3.Abs(point) - amount, Vector3.Zero)
        End Function


        Public ReadOnly Property InstructionCount As Integer
            Get
                Return _instructions.Length
            End Get
        End Property

        Friend ReadOnly Property Instructions As IReadOnlyList(Of FieldInstruction)
            Get
                ' Each read creates a new read-only wrapper, but the wrapped elements are the same
                ' instruction objects.
                Return Array.AsReadOnly(_instructions)
            End Get
        End Property

        Public Sub Transform(transformation As Matrix4x4) Implements ISdf.Transform
            ' Always throws, whatever the matrix.
            Throw New InvalidOperationException("Compiled scenes are immutable. Edit the document and compile a new snapshot.")
        End Sub

        Public Function Clone() As ISdf Implements ISdf.Clone
            ' Returns the same instance, so every clone shares one program and its instruction
            ' objects.
            Return Me
        End Function
    End Class
End Namespace
