' Turns a tree of scene nodes into a flat list of field instructions, plus side lists of lights,
' cameras and meshes, and a world-space bounding box. Compile makes a fresh compiler and runs the
' recursive Visit on each root. Visit emits a node's own primitive instruction first, then each
' child's instructions. After each later operand it adds an operation instruction built by
' Combine, so every operation follows both of its operands. Begin and End instructions bracket
' skinned or self-modified groups. CombineBounds and the primitive-box helpers carry a
' conservative box up the tree alongside the instructions. ValidateTree repeats the structural
' checks without emitting anything.
Imports System.Collections.Generic
Imports System.Numerics
Imports BradeZo.BradeZo.Core.SDF.Evaluation
Imports BradeZo.BradeZo.Utils.Math

Namespace Core.Scene.SceneGraph

    ''' <summary>
    ''' Flattens a scene hierarchy into interpreter instructions.
    ''' </summary>
    Public NotInheritable Class SceneCompiler

        ''' <summary>
        ''' Instructions in emission order. Domain End entries refer back to their Begin entry by
        ''' its index in this list, so entries may only be removed while nothing has been appended
        ''' after them.
        ''' </summary>
        Private ReadOnly _program As New List(Of FieldInstruction)
        ''' <summary>
        ''' Node IDs of emitted primitives in emission order; each primitive instruction's
        ''' PrimitiveId is its index here.
        ''' </summary>
        Private ReadOnly _ids As New List(Of Guid)
        ''' <summary>
        ''' Shared by every root in one Compile call, so a node reached twice, whether through a
        ''' cycle or from two parents or roots, is rejected.
        ''' </summary>
        Private ReadOnly _visited As New HashSet(Of SceneNode)
        ''' <summary>
        ''' Rejects a repeated NodeId across the whole compile, even when it sits on two distinct
        ''' node objects.
        ''' </summary>
        Private ReadOnly _nodeIds As New HashSet(Of Guid)
        Private ReadOnly _cancellation As Threading.CancellationToken
        ''' <summary>
        ''' Number of Begin domains currently open along the recursion path, counting both skin and
        ''' modifier domains against the same depth limit.
        ''' </summary>
        Private _openDomains As Integer
        Private ReadOnly _lights As New List(Of SceneLight)
        Private ReadOnly _cameras As New List(Of SceneCamera)
        Private ReadOnly _meshes As New List(Of SceneMesh)

        ''' <summary>
        ''' Private, so each compiler instance serves exactly one Compile call and its lists start
        ''' empty.
        ''' </summary>
        Private Sub New(cancellation As Threading.CancellationToken)
            _cancellation = cancellation
        End Sub

        ''' <summary>
        ''' Compiles visible scene roots into fields.
        ''' </summary>
        Public Shared Function Compile(roots As IEnumerable(Of SceneNode),
                                       Optional cancellation As Threading.CancellationToken = Nothing) _
                                       As CompiledScene
            ' A cancelled token fails before any work; Visit checks it again at every node.
            If roots Is Nothing Then Throw New ArgumentNullException(NameOf(roots))
            cancellation.ThrowIfCancellationRequested()

            ' Roots are treated like siblings under an implicit union group. The first root with
            ' geometry emits no operation, and each later one is joined to everything before it
            ' using that root's own boolean and smoothing settings.
            Dim compiler As New SceneCompiler(cancellation)
            Dim rootBounds = BoundingBox.Empty
            Dim hasGeometry = False
            For Each root In roots
                Dim bounds = compiler.Visit(root, Matrix4x4.Identity, 0, Matrix4x4.Identity)
                ' Invisible roots and roots without geometry return an invalid box. They add no
                ' operation and leave the running bounds untouched.
                If bounds.IsValid() Then
                    If hasGeometry Then compiler.Combine(root, root.BooleanOperation, root.SmoothingRadius,
                                                         root.SmoothingShape, root.SmoothingSteps,
                                                         root.SmoothingMaterialBlend, root.SmoothingMaterialWidth,
                                                         root.EdgeSoftness)
                    ' For the first geometric root the accumulated box is still empty, so
                    ' CombineBounds just returns this root's box whatever mode is passed.
                    rootBounds = compiler.CombineBounds(rootBounds, bounds,
                                                        If(hasGeometry, root.BooleanOperation, SceneNode.BooleanMode.Union),
                                                        root.SmoothingRadius, root.EdgeSoftness)
                    hasGeometry = True
                End If
            Next
            ' Lights, cameras and meshes are gathered in visit order, even from branches that
            ' produce no geometry.
            Return New CompiledScene(compiler._program, compiler._ids, rootBounds) With {
                .Lights = compiler._lights.ToArray(), .Cameras = compiler._cameras.ToArray(),
                .Meshes = compiler._meshes.ToArray()}
        End Function

        ''' <summary>
        ''' Validates ownership, cycles and depth without changing compiler state.
        ''' </summary>
        Public Shared Sub ValidateTree(roots As IEnumerable(Of SceneNode))
            ' One seen-set and one ID-set span all roots, matching Compile's rule that no node or
            ' ID may appear twice anywhere. Unlike Visit, this walk also descends into invisible
            ' nodes.
            Dim seen As New HashSet(Of SceneNode), ids As New HashSet(Of Guid)
            For Each root In roots : ValidateTreeNode(root, 0, seen, ids) : Next
        End Sub

        ''' <summary>
        ''' Depth starts at 0 for a root. Because the check is depth &gt; 32, chains of up to 33
        ''' nodes are accepted.
        ''' </summary>
        Private Shared Sub ValidateTreeNode(node As SceneNode, depth As Integer, seen As HashSet(Of SceneNode),
                                            ids As HashSet(Of Guid))
            If node Is Nothing Then Throw New SceneCompilationException(Nothing, "Null scene node.")
            ' The node count is checked before adding, so at most 100000 distinct nodes pass. The
            ' 100001st node throws.
            If depth > 32 OrElse seen.Count >= 100000 Then _
                Throw New SceneCompilationException(node, "Scene tree exceeds depth/node limits.")
            ' Seen.Add is tested first, so a revisited node is reported even when its ID would
            ' also clash. An empty Guid is always refused.
            If Not seen.Add(node) OrElse node.NodeId = Guid.Empty OrElse Not ids.Add(node.NodeId) Then _
                Throw New SceneCompilationException(node, "Cycle, shared tree node, or duplicate ID.")
            If node.Children Is Nothing Then Throw New SceneCompilationException(node, "Missing children collection.")
            For Each child In node.Children : ValidateTreeNode(child, depth + 1, seen, ids) : Next
        End Sub

        ''' <summary>
        ''' TransformNormal drops translation, so only the world's rotation and scale bend the
        ''' direction before it is renormalised. Cameras pass +Z and +Y, and lights pass -Y.
        ''' </summary>
        Private Shared Function Aim(direction As Vector3, world As Matrix4x4) As Vector3
            ' An authored orientation is intentional. A null rotation linearly collapses a direction,
            ' so fall back only when the transformed vector is numerically undefined.
            Dim transformed = Vector3.TransformNormal(direction, world)
            Return If(transformed.LengthSquared() > 1.0E-20F, Vector3.Normalize(transformed), direction)
        End Function

        ''' <summary>
        ''' Emits the instructions for a node and its visible descendants, and returns their
        ''' world-space box. The box is invalid (Empty) when the branch holds no geometry. parent is
        ''' the accumulated world matrix and parentRotation holds only the accumulated orientations.
        ''' </summary>
        Private Function Visit(node As SceneNode, parent As Matrix4x4, depth As Integer,
                               parentRotation As Matrix4x4) As BoundingBox
            _cancellation.ThrowIfCancellationRequested()
            If node Is Nothing Then Throw New SceneCompilationException(Nothing, "Null scene node.")
            If depth > 32 Then Throw New SceneCompilationException(node, "Hierarchy exceeds 32 levels.")
            ' The node and its ID are recorded before the visibility test, so hidden nodes still
            ' count toward the cycle and duplicate checks. Their children, however, are never
            ' visited.
            If Not _visited.Add(node) OrElse node.NodeId = Guid.Empty OrElse Not _nodeIds.Add(node.NodeId) _
                Then Throw New SceneCompilationException(node, "Cycle, shared tree node, or duplicate ID.")
            If Not node.IsVisible Then Return BoundingBox.Empty
            ' Both the child-facing BooleanOperation and the Csg-facing CsgOperation are validated
            ' on every visible node, whatever its kind.
            If Not [Enum].IsDefined(GetType(SceneNode.BooleanMode), node.BooleanOperation) OrElse
               Not [Enum].IsDefined(GetType(SceneNode.BooleanMode), node.CsgOperation) OrElse
               Not Single.IsFinite(node.SmoothingRadius) OrElse node.SmoothingRadius < 0 OrElse
               Not Single.IsFinite(node.CsgBlendRadius) OrElse node.CsgBlendRadius < 0 Then _
                Throw New SceneCompilationException(node, "Invalid boolean operation or blend radius.")
            If node.Kind <> SceneNode.SceneNodeKind.Group AndAlso node.Kind <> SceneNode.SceneNodeKind.Primitive AndAlso
               node.Kind <> SceneNode.SceneNodeKind.Csg AndAlso node.Kind <> SceneNode.SceneNodeKind.Bone AndAlso _
               node.Kind <> SceneNode.SceneNodeKind.Light AndAlso node.Kind <> SceneNode.SceneNodeKind.Camera AndAlso _
               node.Kind <> SceneNode.SceneNodeKind.Mesh Then _
                Throw New SceneCompilationException(node, $"Node kind {node.Kind} is not implemented.")
            ' Null transforms or child collections are refused before any matrix is built. Even
            ' leaf nodes need an empty Children collection.
            If node.Transform Is Nothing OrElse node.Children Is Nothing Then _
                Throw New SceneCompilationException(node, "Missing transform or children.")

            ' System.Numerics uses row vectors, so local * parent applies the node's own transform
            ' first and then its ancestors'.
            Dim world As Matrix4x4 = node.Transform.ToMatrix() * parent
            ' Only orientations are chained here; scale and translation are left out. That lets
            ' the transpose below serve as an inverse.
            Dim absoluteRotation As Matrix4x4 = Matrix4x4.CreateFromQuaternion(node.Transform.Orientation) *
                                                parentRotation
            ' Transpose(rotation) equals inverse(rotation) for this orthonormal local transform. It
            ' rotates the parameters' world-space reference back into local space so absolute or
            ' compound ancestor object rotations cannot turn a already-attached texture with them.
            Dim textureProjection As Matrix4x4 = Matrix4x4.CreateTranslation(
                -Vector3.Transform(node.Transform.Pivot, world)) * Matrix4x4.Transpose(absoluteRotation) *
                Matrix4x4.CreateTranslation(node.Transform.Pivot)
            Dim inverse As Matrix4x4
            ' A non-finite world, a singular world or a non-finite inverse all fail here. Later
            ' primitive and domain instructions rely on inverse being usable.
            If Not MatrixFinite(world) OrElse Not Matrix4x4.Invert(world, inverse) OrElse Not MatrixFinite(inverse) Then _
                Throw New SceneCompilationException(node, "Transform must be finite and invertible.")

            ' Lights, cameras and meshes are recorded as side data. They still fall through to the
            ' domain and child handling below, so such nodes may also parent geometry.
            If node.Kind = SceneNode.SceneNodeKind.Light Then
                ' Without stored values the light takes the default point-light array. Kind,
                ' colour and the other settings are read from fixed slots of that array.
                Dim v = If(node.ObjectValues, SceneObjects.DefaultLight(LightKind.Point))
                _lights.Add(New SceneLight With {
                            .Id = node.NodeId, .Kind = CType(v(SceneObjects.LightKindAt), LightKind), .Position = world.Translation,
                            .Direction = Aim(-Vector3.UnitY, world), .Colour = New Vector3(v(SceneObjects.LightColourAt), v(SceneObjects.LightColourAt + 1), v(SceneObjects.LightColourAt + 2)),
                            .Strength = v(SceneObjects.LightStrengthAt), .Size = v(SceneObjects.LightSizeAt), .ConeDegrees = v(SceneObjects.LightConeAt), .Softness = v(SceneObjects.LightSoftnessAt)})
            ElseIf node.Kind = SceneNode.SceneNodeKind.Mesh Then
                ' A mesh node with an empty or null source is silently skipped rather than
                ' rejected.
                If Not String.IsNullOrEmpty(node.MeshSource) Then
                    _meshes.Add(New SceneMesh With {
                                .Id = node.NodeId, .Source = node.MeshSource, .World = world,
                                .JointDeltas = node.MeshPose, .Materials = node.MeshMaterials,
                                .SmoothAngle = node.MeshSmoothAngle})
                End If
            ElseIf node.Kind = SceneNode.SceneNodeKind.Camera Then
                Dim v = If(node.ObjectValues, SceneObjects.DefaultCamera())
                _cameras.Add(New SceneCamera With {
                             .Id = node.NodeId, .Name = node.Name, .Position = world.Translation,
                             .Forward = Aim(Vector3.UnitZ, world), .Up = Aim(Vector3.UnitY, world),
                             .FovDegrees = v(SceneObjects.CameraFovAt), .LensRadius = v(SceneObjects.CameraLensAt), .FocusDistance = v(SceneObjects.CameraFocusAt)})
            End If
            Dim branchBounds = BoundingBox.Empty
            Dim hasGeometry = False
            Dim skinDomain = -1
            ' A skin domain opens before the node's own primitive or modifier domain. Its Begin
            ' instruction is therefore outermost, and its End is emitted last.
            If node.SkinPose IsNot Nothing Then
                _openDomains += 1
                If _openDomains > CompiledScene.MaximumDomainDepth Then _
                    Throw New SceneCompilationException(node, "Modified groups can be nested at most 8 deep.")
                ' The Begin uses identity matrices; the skin pose alone carries the transformation
                ' for the bracketed instructions.
                skinDomain = _program.Count
                _program.Add(New FieldInstruction With {
                             .Domain = DomainKind.Begin, .Inverse = Matrix4x4.Identity, .World = Matrix4x4.Identity,
                             .DistanceScale = 1.0F, .Skin = node.SkinPose})
            End If
            ' Only Primitive nodes emit a leaf instruction. They start with hasGeometry already
            ' set, so each geometric child is combined with this primitive.
            If node.Kind = SceneNode.SceneNodeKind.Primitive Then
                Dim sweep As CompiledSweep = Nothing
                ' Throws on bad parameters, and sets sweep only for swept custom profiles.
                ValidatePrimitive(node, sweep)
                _ids.Add(node.NodeId)
                ' Custom profiles are flattened before storage, and the array is cloned so later
                ' edits to the node's parameters cannot reach the compiled program.
                _program.Add(New FieldInstruction With {
                             .Primitive = node.Primitive, .Sweep = sweep,
                             .Text = If(node.Primitive = SceneNode.PrimitiveType.ExtrudedText,
                                       TextProfile.Compile(node.PrimitiveParameters), Nothing),
                             .Parameters = If(PrimitiveCatalog.IsCustom(node.Primitive),
                                              CustomProfile.Flatten(node.PrimitiveParameters,
                                                                    PrimitiveCatalog.IsRevolution(node.Primitive)),
                                              node.PrimitiveParameters).Clone(),
                             .Inverse = inverse, .DistanceScale = AffineDistance.ScaleFromInverse(inverse),
                             .TextureProjection = textureProjection, .SelfOffset = node.SelfSmoothRadius,
                             .SelfOnion = node.SelfFieldModeValue = SceneNode.SelfFieldMode.Onion,
                             .OnionLayerCount = node.OnionLayerCount, .OnionLayerSpacing = node.OnionLayerSpacing,
                             .Elongation = node.Elongation, .Deformation = node.Deformation,
                             .PrimitiveId = _ids.Count - 1, .Tool = node.Extruder,
                             .Material = node.Material, .RevolutionAngleDegrees = node.RevolutionAngleDegrees})
                ' Swept shapes take their local box from the compiled sweep. That box grows by the
                ' self-rounding radius only, while the non-swept path in PrimitiveBounds also adds
                ' elongation.
                If sweep Is Nothing Then
                    branchBounds = PrimitiveBounds(node, world)
                Else
                    Dim selfOffset = New Vector3(node.SelfSmoothRadius)
                    branchBounds = BoundingBox.TransformAABB(
                        New BoundingBox(sweep.Bounds.Min - selfOffset, sweep.Bounds.Max + selfOffset), world)
                End If
                ' Deformation is measured on the untransformed local box, then moved into world
                ' space. This replaces the box computed just above.
                If Not node.Deformation.IsNone Then
                    Dim selfOffset = New Vector3(node.SelfSmoothRadius)
                    Dim localBounds = If(sweep Is Nothing,
                                         PrimitiveBounds(node, Matrix4x4.Identity),
                                         New BoundingBox(sweep.Bounds.Min - selfOffset, sweep.Bounds.Max + selfOffset))
                    Dim taperReach As Vector3 = Vector3.Zero
                    Dim twistReach As Vector3 = Vector3.Zero
                    ' Extent also returns taper and twist reach values, which are written onto the
                    ' primitive instruction. That instruction is still the last one emitted,
                    ' because nothing has been appended since.
                    Dim distorted = node.Deformation.Extent(localBounds, taperReach, twistReach)
                    _program(_program.Count - 1).TaperReach = taperReach
                    _program(_program.Count - 1).TwistReach = twistReach
                    ' If the deformed extent is not finite the branch becomes unbounded instead of
                    ' carrying a non-finite box.
                    branchBounds = If(distorted.IsFinite,
                                      BoundingBox.TransformAABB(distorted, world),
                                      BoundingBox.Unbounded)
                End If
                ' Material height reach is added after deformation and only to finite boxes; an
                ' unbounded box stays unbounded.
                If branchBounds.IsFinite Then branchBounds = branchBounds.Expanded(node.Material.HeightReach)
                hasGeometry = True
            ElseIf node.Primitive <> SceneNode.PrimitiveType.Unknown Then
                ' Only Primitive nodes may carry a primitive type, so any other kind must have
                ' Unknown.
                Throw New SceneCompilationException(node, "A non-primitive node contains primitive geometry.")
            End If
            Dim targetDomain = -1
            ' Non-primitive nodes get a modifier domain only when they deform, round or use a
            ' non-default self field mode. ValidateSelfModifiers also demands a valid revolution
            ' angle and onion settings, even for groups.
            If node.Kind <> SceneNode.SceneNodeKind.Primitive AndAlso
               (Not node.Deformation.IsNone OrElse node.SelfSmoothRadius <> 0 OrElse node.SelfFieldModeValue <> Nothing) Then
                ValidateSelfModifiers(node)
                _openDomains += 1
                If _openDomains > CompiledScene.MaximumDomainDepth Then _
                    Throw New SceneCompilationException(node, "Modified groups can be nested at most 8 deep.")
                ' Unlike the skin domain, this Begin carries the node's own world and inverse, so
                ' modifiers act in the group's local space.
                targetDomain = _program.Count
                _program.Add(New FieldInstruction With {
                             .Domain = DomainKind.Begin, .Inverse = inverse, .World = world,
                             .DistanceScale = AffineDistance.ScaleFromInverse(inverse),
                             .SelfOffset = node.SelfSmoothRadius,
                             .SelfOnion = node.SelfFieldModeValue = SceneNode.SelfFieldMode.Onion,
                             .OnionLayerCount = node.OnionLayerCount, .OnionLayerSpacing = node.OnionLayerSpacing,
                             .Deformation = node.Deformation})
            End If

            ' Children receive the node's full world matrix and its orientation-only chain
            ' separately.
            For Each child In node.Children
                Dim childBounds = Visit(child, world, depth + 1, absoluteRotation)
                If childBounds.IsValid() Then
                    ' A Csg node imposes one operation and blend setting on all its children. Any
                    ' other node lets each child choose how it joins the siblings before it.
                    Dim operation = If(node.Kind = SceneNode.SceneNodeKind.Csg, node.CsgOperation, child.BooleanOperation)
                    Dim blendRadius = If(node.Kind = SceneNode.SceneNodeKind.Csg, node.CsgBlendRadius, child.SmoothingRadius)
                    Dim isBoolean = node.Kind = SceneNode.SceneNodeKind.Csg
                    ' The first geometric child of a non-primitive node emits no operation, so its
                    ' own boolean mode is ignored. For example, a group whose children are
                    ' subtract then union gives the first child's geometry, then the second's,
                    ' then one union.
                    If hasGeometry Then Combine(node, operation, blendRadius,
                                                If(isBoolean, node.CsgBlendShape, child.SmoothingShape),
                                                If(isBoolean, node.CsgBlendSteps, child.SmoothingSteps),
                                                If(isBoolean, node.CsgMaterialBlend, child.SmoothingMaterialBlend),
                                                If(isBoolean, node.CsgMaterialWidth, child.SmoothingMaterialWidth),
                                                If(isBoolean, node.CsgEdgeSoftness, child.EdgeSoftness))
                    ' Until geometry exists the box is merged as a union, which simply adopts the
                    ' child's box.
                    branchBounds = CombineBounds(branchBounds, childBounds, If(hasGeometry, operation, SceneNode.BooleanMode.Union), blendRadius,
                                                 If(isBoolean, node.CsgEdgeSoftness, child.EdgeSoftness))
                    hasGeometry = True
                End If
            Next
            If targetDomain >= 0 Then
                _openDomains -= 1
                If hasGeometry Then
                    ' DomainStart records the index of the matching Begin, so the End can be
                    ' paired with it.
                    _program.Add(New FieldInstruction With {.Domain = DomainKind.End, .DomainStart = targetDomain})
                    If branchBounds.IsFinite Then
                        ' The world box is taken back into the group's local space and grown by
                        ' the self-rounding radius. The deformation then bounds it, and the result
                        ' returns to world space. Each round trip through TransformAABB can only
                        ' enlarge the box.
                        Dim affine = BoundingBox.TransformAABB(branchBounds, inverse)
                        Dim bounds = affine.Expanded(node.SelfSmoothRadius)
                        branchBounds = BoundingBox.TransformAABB(node.Deformation.Bounds(bounds), world)
                    End If
                Else
                    ' With no geometry the Begin is still the last instruction, so removing it by
                    ' index leaves the program as if the domain had never opened.
                    _program.RemoveAt(targetDomain)
                End If
            End If
            If skinDomain >= 0 Then
                _openDomains -= 1
                ' Any instruction after the skin Begin, including the node's own primitive, keeps
                ' the domain open.
                If _program.Count > skinDomain + 1 Then
                    _program.Add(New FieldInstruction With {.Domain = DomainKind.End, .DomainStart = skinDomain})
                    If branchBounds.IsValid() AndAlso branchBounds.IsFinite Then _
                        branchBounds = node.SkinPose.Bounds(branchBounds)
                Else
                    ' Removing the lone Begin keeps empty skin domains out of the program.
                    _program.RemoveAt(skinDomain)
                End If
            End If
            ' Checked when each node finishes, so the limit is enforced after every subtree rather
            ' than per instruction.
            If _program.Count > CompiledScene.MaximumInstructions Then _
                Throw New SceneCompilationException(node, "Scene exceeds 4096 field instructions.")
            Return branchBounds
        End Function

        ''' <summary>
        ''' Appends one operation instruction that merges the preceding operand with the one just
        ''' emitted, after validating every blend setting it will store.
        ''' </summary>
        Private Sub Combine(node As SceneNode, operation As SceneNode.BooleanMode, radius As Single,
                            shape As SceneNode.BlendShape, steps As Integer,
                            materialBlend As SceneNode.MaterialBlend, materialWidth As Single, softness As Single)
            If Not [Enum].IsDefined(GetType(SceneNode.BooleanMode), operation) OrElse
               Not Single.IsFinite(radius) OrElse radius < 0 OrElse
               Not [Enum].IsDefined(GetType(SceneNode.BlendShape), shape) OrElse
               steps < 1 OrElse steps > SceneNode.MaxBlendSteps OrElse
               Not [Enum].IsDefined(GetType(SceneNode.MaterialBlend), materialBlend) OrElse
               Not Single.IsFinite(materialWidth) OrElse materialWidth < 0 OrElse
               Not Single.IsFinite(softness) OrElse softness < 0 Then _
                Throw New SceneCompilationException(
                    node, "Invalid boolean operation or smoothing radius.")
            ' Symmetric difference is accepted only with a zero radius; any positive radius throws
            ' even though it passed the general checks.
            If operation = SceneNode.BooleanMode.SymmetricDifference AndAlso radius <> 0 Then _
                Throw New SceneCompilationException(node, "XOR does not support smooth blending.")
            ' Edge softness is kept only for detail operations other than Paint. Every other mode
            ' stores 0, whatever softness was passed.
            _program.Add(New FieldInstruction With {
                         .IsOperation = True, .Operation = operation, .BlendRadius = radius,
                         .BlendShape = shape, .BlendSteps = steps,
                         .MaterialBlend = materialBlend, .MaterialWidth = materialWidth,
                         .EdgeSoftness = If(FieldMath.IsDetail(operation) AndAlso
                                            operation <> SceneNode.BooleanMode.Paint, softness, 0.0F)})
        End Sub

        ''' <summary>
        ''' Gives a conservative world box for combining accumulated box a with operand box b under
        ''' the given mode. An invalid a means nothing precedes, so b is taken as is.
        ''' </summary>
        Private Function CombineBounds(a As BoundingBox, b As BoundingBox,
                                       operation As SceneNode.BooleanMode,
                                       radius As Single, Optional softness As Single = 0.0F) As BoundingBox
            If Not a.IsValid() Then Return b
            ' Detail operations keep the existing box: Relief and Displace widen it by radius plus
            ' softness, while the others leave it unchanged. For example, a box reaching x = 2
            ' with radius 0.3 and softness 0.1 widens to x = 2.4.
            If FieldMath.IsDetail(operation) Then
                If a.IsFinite AndAlso (operation = SceneNode.BooleanMode.Relief OrElse
                                       operation = SceneNode.BooleanMode.Displace) _
                    Then Return a.Expanded(radius + softness)
                Return a
            End If
            ' Any positive blend radius gives up on a finite box entirely, whatever the mode.
            If radius > 0 Then Return BoundingBox.Unbounded
            Select Case operation
                ' Subtracting can only remove material from a, so a's box still covers the result.
                Case SceneNode.BooleanMode.Subtract : Return a
                Case SceneNode.BooleanMode.Intersect : Return BoundingBox.Union(a, b)
                Case Else : Return BoundingBox.Union(a, b)
            End Select
        End Function

        ''' <summary>
        ''' Throws on any invalid primitive. For SweptCustom it also returns the compiled sweep
        ''' through the ByRef argument, so Visit need not compile it twice.
        ''' </summary>
        Friend Shared Sub ValidatePrimitive(node As SceneNode,
                                            Optional ByRef sweep As CompiledSweep = Nothing)
            ' Cleared first, so every path except the swept one leaves the caller with Nothing.
            sweep = Nothing
            Dim p = node.PrimitiveParameters
            ' Primitive type values of 8 and up defer to the catalog or the sweep validator. Below
            ' 8, only the six listed basic kinds are accepted, and any other value falls to the
            ' Unsupported case.
            If CInt(node.Primitive) >= 8 Then
                Dim profileError = If(node.Primitive = SceneNode.PrimitiveType.SweptCustom,
                                      SweepProfile.ValidationError(p, sweep),
                                      PrimitiveCatalog.ValidationError(node.Primitive, p))
                If profileError IsNot Nothing Then Throw New SceneCompilationException(node, profileError)
                ValidateSelfModifiers(node)
                Return
            End If
            ' Number of parameters each basic kind takes; a wrong count is refused before any
            ' value is read.
            Dim expected As Integer
            Select Case node.Primitive
                Case SceneNode.PrimitiveType.Sphere : expected = 1
                Case SceneNode.PrimitiveType.Box : expected = 3
                Case SceneNode.PrimitiveType.Cylinder, SceneNode.PrimitiveType.Torus, SceneNode.PrimitiveType.Capsule,
                     SceneNode.PrimitiveType.Cone : expected = 2
                Case Else : Throw New SceneCompilationException(node, "Unsupported primitive type.")
            End Select
            ' A null array, a wrong length or any NaN or infinity fails before the range check
            ' below runs.
            If p Is Nothing OrElse p.Length <> expected OrElse p.Any(Function(v) Not Single.IsFinite(v)) Then _
                Throw New SceneCompilationException(node, "Invalid primitive parameters.")
            ' Bounded dimensions keep distances representable and prevent accidental huge bursts.
            If p.Any(Function(v) v <= 0.0F OrElse v > 1000000.0F) Then _
                Throw New SceneCompilationException(node, "Primitive dimensions must be positive and at most 1000000 scene units.")
            ' Every accepted primitive, basic or catalog, also passes the shared modifier checks.
            ValidateSelfModifiers(node)
        End Sub

        ''' <summary>
        ''' Checks the settings shared by primitives and modified groups. It runs even when a
        ''' setting is inactive, so defaults must also pass.
        ''' </summary>
        Private Shared Sub ValidateSelfModifiers(node As SceneNode)
            ' An angle of exactly 360 passes; 0 and negative angles do not.
            If Not Single.IsFinite(node.RevolutionAngleDegrees) OrElse
               node.RevolutionAngleDegrees <= 0.0F OrElse
               node.RevolutionAngleDegrees > 360.0F Then _
                Throw New SceneCompilationException(
                    node, "Revolution angle must be greater than 0 and at most 360 degrees.")
            If Not Single.IsFinite(node.SelfSmoothRadius) OrElse node.SelfSmoothRadius < 0 OrElse
               Not [Enum].IsDefined(GetType(SceneNode.SelfFieldMode), node.SelfFieldModeValue) Then _
                Throw New SceneCompilationException(node, "Invalid surface modifier mode or amount.")
            ' Onion settings are checked even when the self mode is not Onion; a count of 0 fails
            ' regardless.
            If node.OnionLayerCount < 1 OrElse node.OnionLayerCount > 32 OrElse
               Not Single.IsFinite(node.OnionLayerSpacing) OrElse node.OnionLayerSpacing <= 0 OrElse
               node.OnionLayerSpacing > 1000000.0F Then _
                Throw New SceneCompilationException(
                    node, "Onion layers must have a count from 1 to 32 and finite, positive spacing.")
            Dim deformationError = node.Deformation.ValidationError()
            If deformationError IsNot Nothing Then Throw New SceneCompilationException(node, deformationError)
            ' Each axis must lie in 0 to 1000000. Zero on all three means no elongation and skips
            ' the support check.
            Dim e = node.Elongation
            If Not Single.IsFinite(e.X) OrElse Not Single.IsFinite(e.Y) OrElse Not Single.IsFinite(e.Z) OrElse
               e.X < 0 OrElse e.Y < 0 OrElse e.Z < 0 OrElse e.X > 1000000.0F OrElse e.Y > 1000000.0F OrElse
               e.Z > 1000000.0F Then _
                Throw New SceneCompilationException(
                    node, "Elongation must be finite, nonnegative and at most one million scene units.")
            ' Any nonzero axis requires the primitive to support exact elongation.
            If (e.X > 0 OrElse e.Y > 0 OrElse e.Z > 0) AndAlso
               Not PrimitiveCatalog.SupportsExactElongation(node.Primitive) Then _
                Throw New SceneCompilationException(
                    node, "Exact elongation is not supported for this asymmetric primitive.")
        End Sub

        ''' <summary>
        ''' Bounds a deformed shape given its world box: it maps the box into local space, lets the
        ''' deformation enlarge it there, and maps the result back to world.
        ''' </summary>
        Friend Shared Function DeformedBounds(bounds As BoundingBox, deformation As PrimitiveDeformation,
                                              world As Matrix4x4) As BoundingBox
            ' With no deformation, or an already unbounded box, the input box is returned
            ' unchanged.
            If deformation.IsNone OrElse Not bounds.IsFinite Then Return bounds
            Dim inverse As Matrix4x4
            ' A singular world matrix cannot map the box to local space, so the result is
            ' unbounded.
            If Not Matrix4x4.Invert(world, inverse) Then Return BoundingBox.Unbounded
            Return BoundingBox.TransformAABB(
                deformation.Bounds(BoundingBox.TransformAABB(bounds, inverse)), world)
        End Function

        Private Shared Function PrimitiveBounds(node As SceneNode, world As Matrix4x4) As BoundingBox
            Return GetPrimitiveBounds(node.Primitive, node.PrimitiveParameters, node.SelfSmoothRadius,
                                      world, node.Elongation, node.RevolutionAngleDegrees)
        End Function

        ''' <summary>
        ''' Builds the world box for a primitive from its parameters. The local box grows on each
        ''' axis by offset plus elongation before the world transform. For example, a sphere of
        ''' radius 2 with offset 0.5 and elongation (1,0,0) spans ±3.5 in x and ±2.5 in y and z.
        ''' </summary>
        Friend Shared Function GetPrimitiveBounds(kind As SceneNode.PrimitiveType, p As Single(),
                                                  offset As Single, world As Matrix4x4,
                                                  Optional elongation As Vector3 = Nothing,
                                                  Optional revolutionDegrees As Single = 360.0F) As BoundingBox
            ' Exact elongation displaces the isophote outward, so every primitive's
            ' local extent grows by that possibly anisotropic amount before self
            ' rounding and affine transformation.
            Dim local As BoundingBox
            ' Swept and text shapes compile their profile just to read its bounds. Every other
            ' kind uses the table in LocalPrimitiveBox.
            If kind = SceneNode.PrimitiveType.SweptCustom Then
                local = SweepProfile.Compile(p).Bounds
            ElseIf kind = SceneNode.PrimitiveType.ExtrudedText Then
                local = TextProfile.Compile(p).Bounds
            Else
                Dim profile = LocalPrimitiveBox(kind, p, revolutionDegrees)
                ' Kinds the table does not know yield an unbounded box instead of an error.
                If profile Is Nothing Then Return BoundingBox.Unbounded
                local = profile.Value
            End If
            Dim grow = New Vector3(offset) + elongation
            Return BoundingBox.TransformAABB(
                New BoundingBox(local.Min - grow, local.Max + grow), world)
        End Function

        ''' <summary>
        ''' Returns the untransformed box for a primitive from its parameter array, or Nothing when
        ''' the kind is not a known profile. The symmetric helper spans ±x, ±y, ±z; centred keeps x
        ''' and z symmetric but takes explicit y limits.
        ''' </summary>
        Private Shared Function LocalPrimitiveBox(kind As SceneNode.PrimitiveType,
                                                  p As Single(), revolutionDegrees As Single) _
                                                  As BoundingBox?
            Dim symmetric = Function(x As Single, y As Single, z As Single) _
                New BoundingBox(New Vector3(-x, -y, -z), New Vector3(x, y, z))
            Dim centred = Function(x As Single, y0 As Single, y1 As Single, z As Single) _
                New BoundingBox(New Vector3(-x, y0, -z), New Vector3(x, y1, z))
            Select Case kind
                Case SceneNode.PrimitiveType.Sphere : Return symmetric(p(0), p(0), p(0))
                ' Box parameters are full edge lengths, so each is halved.
                Case SceneNode.PrimitiveType.Box : Return symmetric(p(0) * 0.5F, p(1) * 0.5F, p(2) * 0.5F)
                ' The first parameter is the radius and the second the full height. For example,
                ' radius 1 and height 4 spans ±1 in x and z and ±2 in y.
                Case SceneNode.PrimitiveType.Cylinder, SceneNode.PrimitiveType.Cone : Return symmetric(p(0), p(1) * 0.5F, p(0))
                ' The half-length plus the end-cap radius. For example, radius 1 and length 4
                ' reaches ±3 in y.
                Case SceneNode.PrimitiveType.Capsule : Return symmetric(p(0), p(1) * 0.5F + p(0), p(0))
                ' The ring extends radially to the major plus the minor radius, and vertically by
                ' the minor radius alone.
                Case SceneNode.PrimitiveType.Torus : Return symmetric(p(0) + p(1), p(1), p(0) + p(1))
                Case SceneNode.PrimitiveType.RoundBox, SceneNode.PrimitiveType.BoxFrame, SceneNode.PrimitiveType.EllipsoidBound
                    ' Corner radius, frame wall and ellipsoid radius never leave their box.
                    Return symmetric(p(0), p(1), p(2))
                Case SceneNode.PrimitiveType.CappedTorus
                    ' Past a quarter turn the arc's widest point is the full ring radius. Below
                    ' that it is radius times sin(angle). For example, a 30° angle with ring
                    ' radius 2 gives 1, plus the tube radius.
                    Dim arcHalfWidth = p(1) * (If(p(0) >= MathF.PI * 0.5F, 1.0F, MathF.Sin(p(0))))
                    Return centred(arcHalfWidth + p(2), p(1) * MathF.Cos(p(0)) - p(2), p(1) + p(2), p(2))
                Case SceneNode.PrimitiveType.Link
                    Return symmetric(p(1) + p(2), p(0) + p(1) + p(2), p(2))
                Case SceneNode.PrimitiveType.HexPrism
                    Return symmetric(p(0) * 1.1547005F, p(0), p(1))
                Case SceneNode.PrimitiveType.Octahedron : Return symmetric(p(0), p(0), p(0))
                Case SceneNode.PrimitiveType.Pyramid
                    Return centred(0.5F, 0.0F, p(0), 0.5F)
                Case SceneNode.PrimitiveType.RoundedCylinder : Return symmetric(p(0), p(2), p(0))
                Case SceneNode.PrimitiveType.CappedCone
                    Dim maximumRadius = MathF.Max(p(1), p(2))
                    Return symmetric(maximumRadius, p(0), maximumRadius)
                Case SceneNode.PrimitiveType.RoundCone
                    Dim maximumRadius = MathF.Max(p(1), p(2))
                    Return centred(maximumRadius, -p(0) - p(1), p(0) + p(2), maximumRadius)
                Case SceneNode.PrimitiveType.CutSphere
                    ' Height controls the kept/capped side here, so the section radius is capped by the kept half.
                    Dim r = If(p(1) >= 0.0F, MathF.Sqrt(p(0) * p(0) - p(1) * p(1)), p(0))
                    ' For a non-negative cut height the box runs from the cut plane to the top.
                    ' For example, radius 1 and height 0.6 gives a section radius of 0.8 and y
                    ' from 0.6 to 1. A negative height keeps the full radius.
                    Return centred(r, p(1), p(0), r)
                Case SceneNode.PrimitiveType.CutHollowSphere
                    ' The tube thickness p(2) pads every side of the box.
                    Dim outer = (If(p(1) <= 0.0F, MathF.Sqrt(p(0) * p(0) - p(1) * p(1)), p(0))) + p(2)
                    Return centred(outer, -p(0) - p(2), p(1) + p(2), outer)
                Case SceneNode.PrimitiveType.SolidAngle
                    ' Below a quarter turn the cone's rim radius is p(1)*sin(angle) and y starts
                    ' at 0. Past it, the full radius applies and y may dip to p(1)*cos(angle).
                    Dim r = If(p(0) >= MathF.PI * 0.5F, p(1), p(1) * MathF.Sin(p(0)))
                    Return centred(r, MathF.Min(0.0F, p(1) * MathF.Cos(p(0))), p(1), r)
                Case SceneNode.PrimitiveType.TriPrismBound
                    Return centred(p(0) * 0.8660254F, -0.5F * p(0), p(0), p(1))
                Case SceneNode.PrimitiveType.HollowCylinder
                    Return symmetric(p(1), p(2), p(1))
                Case SceneNode.PrimitiveType.DeathStar
                    Dim radius = p(0), offset = p(1), separation = p(2)
                    ' x is where the two spheres' surfaces meet along the axis, and the box stops
                    ' there. For example, radius 1, offset 0.5 and separation 1 give x = 0.875,
                    ' which is non-negative, so y and z stay ±1.
                    Dim x = (radius * radius - offset * offset + separation * separation) / (2 * separation)
                    Dim r = If(x >= 0, radius, MathF.Sqrt(MathF.Max(radius * radius - x * x, 0.0F)))
                    Return New BoundingBox(New Vector3(-radius, -r, -r), New Vector3(x, r, r))
                Case SceneNode.PrimitiveType.Rhombus
                    ' The fourth parameter pads both horizontal axes but not the vertical one.
                    Return symmetric(p(0) + p(3), p(2), p(1) + p(3))
                Case Else
                    ' Planar profiles extrude centrally; revolved profiles also sweep their axial extent about Y.
                    If Not PrimitiveCatalog.IsProfile(kind) Then Return Nothing
                    ' Gives the 2D profile extent as (minX, minY, maxX, maxY).
                    Dim profile = ProfileBox(kind, p)
                    ' For these kinds the last parameter is the extrusion half-depth or, for
                    ' revolved kinds, the radial offset. Custom kinds take it from the end of
                    ' their flattened array.
                    Dim height As Single = p(p.Length - 1)
                    If PrimitiveCatalog.IsCustom(kind) Then height = CustomProfile.Flatten(
                        p, PrimitiveCatalog.IsRevolution(kind)).Last()
                    ' Planar profiles keep their 2D extent in x and y and extrude ±height along z.
                    If Not PrimitiveCatalog.IsRevolution(kind) Then _
                        Return New BoundingBox(New Vector3(profile.X, profile.Y, -height),
                                               New Vector3(profile.Z, profile.W, height))
                    ' Revolving shifts the profile's x range out by height. The inner radius is
                    ' clamped at 0 so a profile crossing the axis does not give a negative radius.
                    Dim minor = MathF.Max(0.0F, height + profile.X), major = height + profile.Z
                    ' A full turn is symmetric, so the major radius bounds both x and z.
                    If revolutionDegrees >= 360.0F Then Return centred(major, profile.Y, profile.W, major)
                    ' The arc runs from -sweep to +sweep, so sweep is half the angle in radians.
                    ' For example, 180 degrees gives 1.5707963.
                    Dim sweep = revolutionDegrees * 0.008726646F
                    Dim minimum = New Vector2(Single.PositiveInfinity)
                    Dim maximum = New Vector2(Single.NegativeInfinity)
                    ' Folds the point at radius r and the given angle into the running 2D min and
                    ' max. Its x and y become the box's x and z.
                    Dim add = Sub(r As Single, angle As Single)
                                  Dim p0 = New Vector2(r * MathF.Cos(angle), r * MathF.Sin(angle))
                                  minimum = Vector2.Min(minimum, p0)
                                  maximum = Vector2.Max(maximum, p0)
                              End Sub
                    ' Both arc ends are added at both radii, which covers the inner corners a
                    ' partial sweep exposes.
                    For Each angle In {-sweep, sweep} : add(minor, angle) : add(major, angle) : Next
                    ' An axis direction inside the arc is where the major radius reaches its
                    ' extreme, so it is added. At 180 degrees, 0 and ±π/2 qualify but π does not,
                    ' giving x from about 0 to major and z of ±major.
                    For Each angle In {0, MathF.PI * 0.5F, -MathF.PI * 0.5F, MathF.PI}
                        If MathF.Abs(angle) <= sweep Then add(major, angle)
                    Next
                    Return New BoundingBox(New Vector3(minimum.X, profile.Y, minimum.Y), New Vector3(maximum.X, profile.W, maximum.Y))
            End Select
        End Function

        ''' <summary>
        ''' Returns a profile's 2D extent for LocalPrimitiveBox. Custom profiles are scanned point
        ''' by point; built-in kinds use the formula table.
        ''' </summary>
        Private Shared Function ProfileBox(kind As SceneNode.PrimitiveType, p As Single()) As Vector4
            Dim symmetric = Function(x As Single, y As Single) New Vector4(-x, -y, x, y)
            ' Flattened values are read as x,y pairs. Integer division drops an odd trailing
            ' value, and an empty profile leaves the infinite seed unchanged.
            If PrimitiveCatalog.IsCustom(kind) Then
                Dim profile = CustomProfile.Flatten(p, PrimitiveCatalog.IsRevolution(kind))
                Dim box = New Vector4(Single.PositiveInfinity, Single.PositiveInfinity,
                                      Single.NegativeInfinity, Single.NegativeInfinity)
                For i = 0 To profile.Length \ 2 - 1 : box = New Vector4(
                    MathF.Min(box.X, profile(2 * i)), MathF.Min(box.Y, profile(2 * i + 1)),
                    MathF.Max(box.Z, profile(2 * i)), MathF.Max(box.W, profile(2 * i + 1))) : Next
                Return box
            End If
            ' Clearing the lowest bit sends each pair of adjacent kind values to one case, so 30
            ' and 31 both land on Case 30.
            Select Case CInt(kind) And Not 1
                Case 30 : Return symmetric(p(0), p(0))
                Case 32, 34, 42 : Return symmetric(p(0), p(1))
                Case 36 : Return New Vector4(-p(0), -p(0) * 0.57735026F, p(0), p(0) * 1.1547005F)
                Case 38 : Return symmetric(p(0) * 1.1547005F, p(0))
                Case 40 : Return symmetric(MathF.Max(p(0), p(1)), p(2))
                Case 44 : Return New Vector4(-p(0), 0.0F, p(0), p(1))
                Case 46
                    Dim radius = p(0) * 1.236068F : Return New Vector4(-radius * 0.95105654F, -radius, radius * 0.95105654F, p(0))
                Case 48 : Return symmetric(p(0), p(0))
                Case 50
                    Dim r = If(p(0) >= MathF.PI * 0.5F, p(1), p(1) * MathF.Sin(p(0)))
                    Return New Vector4(-r, MathF.Min(0.0F, p(1) * MathF.Cos(p(0))), r, p(1))
                Case 52
                    Dim r = If(p(1) >= 0.0F, MathF.Sqrt(p(0) * p(0) - p(1) * p(1)), p(0))
                    Return New Vector4(-r, p(1), r, p(0))
                Case 54
                    Dim r = p(1) * (If(p(0) >= MathF.PI * 0.5F, 1.0F, MathF.Sin(p(0)))) + p(2)
                    Return New Vector4(-r, p(1) * MathF.Cos(p(0)) - p(2), r, p(1) + p(2))
                Case 56
                    Dim halfExtent = 0.5F * p(0) + p(1)
                    Return symmetric(halfExtent, halfExtent)
                ' This profile's box is fixed and ignores its parameters.
                Case 58 : Return New Vector4(-0.6035534F, 0.0F, 0.6035534F, 1.1035534F)
                Case 60 : Return symmetric(p(0), p(1))
                Case 62 : Return symmetric(p(0) * 1.7320508F, 2.0F * p(0))
                Case 64 : Return symmetric(p(0), p(1))
                Case 66
                    Dim outer = p(1), inner = p(2), separation = p(0)
                    ' The same intersection formula as the DeathStar box, with separation, outer
                    ' and inner taken from p(0), p(1) and p(2).
                    Dim x = (outer * outer - inner * inner + separation * separation) / (2 * separation)
                    Dim y = If(x >= 0, outer, MathF.Sqrt(MathF.Max(outer * outer - x * x, 0.0F)))
                    Return New Vector4(-outer, -y, x, y)
                Case 68
                    Dim halfExtentX = p(0) + MathF.Abs(p(2))
                    Return symmetric(halfExtentX, p(1))
                Case 70
                    Dim r = MathF.Max(p(0), p(1))
                    Return New Vector4(-r, -p(0), r, p(2) + p(1))
                Case 72
                    Dim outer = p(0) * 0.95105654F
                    Return New Vector4(-outer, -p(0) * 0.809017F, outer, p(0))
                Case 74
                    Return New Vector4(-p(0), -p(1), p(0), p(0))
                Case Else
                    ' LocalPrimitiveBox has already checked IsProfile, so this is reached only by
                    ' a profile kind that has no case here.
                    Throw New NotSupportedException($"Unsupported planar profile {kind}.")
            End Select
        End Function

        ''' <summary>
        ''' True only when all sixteen entries are finite; a single NaN or infinity fails the
        ''' matrix.
        ''' </summary>
        Friend Shared Function MatrixFinite(m As Matrix4x4) As Boolean
            Return {m.M11, m.M12, m.M13, m.M14, m.M21, m.M22, m.M23, m.M24,
                    m.M31, m.M32, m.M33, m.M34, m.M41, m.M42, m.M43, m.M44}.All(Function(value) Single.IsFinite(value))
        End Function

    End Class

End Namespace
