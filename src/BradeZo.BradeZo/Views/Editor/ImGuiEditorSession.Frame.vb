' Builds read-only snapshots of the editor for the ImGui UI and answers geometric queries against
' the scene. Read gathers an EditorFrame from the view model, the selected node and the current
' animation pose. It caches that frame against scene identity, revision, selection, filter, time,
' playback and pose mode, so repeated reads only refresh the session fields. GetLocalBounds and
' GetFramingBounds compile isolated or re-wrapped copies of nodes with SceneCompiler and measure
' them through FramingBounds. TraceSurface marches a ray against a compiled posed snapshot, which
' it keeps between calls until the scene, its revision or the animation time changes.
Imports System.Numerics
Imports BradeZo.UiInterop
Imports BradeZo.BradeZo.Core.SDF.Evaluation
Imports BradeZo.BradeZo.Core.Scene.SceneGraph
Imports BradeZo.BradeZo.Utils.Math
Imports BradeZo.BradeZo.ViewModels

Namespace Views.Editor
Partial Public NotInheritable Class ImGuiEditorSession
    Implements IEditorSession, IDisposable

    ''' <summary>
    ''' Produces the full UI state for one frame: document info, the filtered outliner list and
    ''' every property of the selected node. A null filter becomes empty, and an empty filter means
    ''' every node counts as a match.
    ''' </summary>
    Public Function Read(Optional filter As String = "") As EditorFrame Implements IEditorSession.Read
        EnsureOpen()
        Dim scene = _viewModel.Scene
        filter = If(filter, "").Trim
        ' The length limit is checked after trimming, so surrounding whitespace never counts
        ' toward the 128 characters.
        If filter.Length > 128 Then Throw New ArgumentOutOfRangeException(NameOf(filter))
        ' The cache key is split between the session fields (scene reference, selected node
        ' reference, filter, time) and values stored inside the cached frame itself (revision,
        ' playing flag, pose mode). All of them must match for the cached frame to be reused.
        If _frameCache IsNot Nothing AndAlso ReferenceEquals(scene, _frameScene) AndAlso scene.CurrentRevision = _frameCache.Revision AndAlso
            ReferenceEquals(scene.SelectedNode, _frameNode) AndAlso filter = _frameFilter AndAlso _frameTime = AnimationTime AndAlso _frameCache.Playing = _playing AndAlso _frameCache.PoseMode = _poseMode Then
            ' File path, document state, status text, preview diagnostic, undo/redo/paste and the
            ' group command can change without a new scene revision, so they are read fresh on
            ' every call rather than taken from the cache.
            Return _frameCache.WithSessionState(If(_viewModel.CurrentFilePath, ""), DocumentStateLabel(_viewModel.Document.State), _viewModel.StatusText, _previewDiagnostic,
                scene.CanUndo, scene.CanRedo, scene.CanPaste, _viewModel.GroupCommand.CanExecute(Nothing))
        End If
        ' Validation runs before any collection, so an invalid tree throws out of Read before the
        ' cache fields are overwritten.
        SceneCompiler.ValidateTree(scene.RootNodes)
        ' total counts every node Collect visits, matched counts the filter hits, and nodes is the
        ' outliner list, capped at 1000 entries across all roots.
        Dim nodes = New List(Of EditorNode)(), total = 0, matched = 0
        For Each child In scene.RootNodes
            ' Each root receives only the remaining budget, and the Take below trims again to the
            ' same bound. For example, with 990 nodes already listed, at most 10 more are added
            ' from this root.
            Dim rootMatches = 0,
                items = Collect(child, Nothing, 0, 0, True, filter.Length = 0, filter, Math.Max(0, 1000 - nodes.Count), total, rootMatches)
            matched += rootMatches
            nodes.AddRange(items.Take(Math.Max(0, 1000 - nodes.Count)))
        Next
        ' VB gives AndAlso priority over OrElse, so canManipulate is true with no selection, or
        ' for any node that is neither a light, camera nor bone, or for any node whose subtree
        ' contains a primitive. A bone with a primitive child qualifies; a light with no children
        ' does not.
        Dim selected = scene.SelectedNode,
            canEdit = selected IsNot Nothing AndAlso Not scene.IsRoot(selected) AndAlso SupportedKind(selected),
            canManipulate = selected Is Nothing OrElse (Not IsSceneObject(selected)) AndAlso selected.Kind <> SceneNode.SceneNodeKind.Bone OrElse HoldsPrimitive(selected),
            composable = canEdit AndAlso canManipulate AndAlso CanCompose(scene, selected),
            time = AnimationTime, pose = CurrentPose()
        ' The posed copy supplies position, rotation and scale when the pose has an entry for the
        ' node. Pivot and shear later come from the unposed node.
        Dim posed = If(selected IsNot Nothing, If(pose.Find(selected.NodeId), selected), Nothing)
        Dim inverse As Matrix4x4
        ' The inverse is only checked for finiteness after Invert succeeds, because AndAlso
        ' short-circuits. A node whose world matrix is singular, such as one scaled to zero on an
        ' axis, therefore cannot be manipulated.
        Dim worldMatrix = If(selected Is Nothing, Matrix4x4.Identity, If(pose.Moving, pose.World(posed), scene.GetWorldMatrix(selected))), timeline = TimelineNode(),
            canManipulateSelection = canEdit AndAlso EffectiveVisibility(scene, selected) AndAlso SceneCompiler.MatrixFinite(worldMatrix) AndAlso
            Matrix4x4.Invert(worldMatrix, inverse) AndAlso SceneCompiler.MatrixFinite(inverse),
            defaultSized = If(selected Is Nothing, Array.Empty(Of Single)(), DefaultPrimitiveParameters(selected.Primitive)),
            canResetPrimitive = canEdit AndAlso selected.Kind = SceneNode.SceneNodeKind.Primitive AndAlso defaultSized.Length > 0 AndAlso defaultSized.Length = selected.PrimitiveParameters.Length AndAlso
                (Not selected.PrimitiveParameters.SequenceEqual(defaultSized) OrElse PrimitiveCatalog.IsRevolution(selected.Primitive) AndAlso selected.RevolutionAngleDegrees <> 360.0F)
        ' SamplePath fills usedSegments as it samples. That list becomes SweepPreviewSegments
        ' beside the sampled points, and both are empty when the selection has no sweep.
        Dim sweep = ReadSweep(selected), usedSegments = New List(Of Integer), sweepPreview = If(sweep Is Nothing, Array.Empty(Of Vector3)(), SweepProfile.SamplePath(sweep.Path, sweep.Strength, usedSegments))
        ' Every selection-dependent property has its own fallback for no selection. Custom
        ' profiles are cloned so the frame does not hold the node's own parameter array, and the
        ' material is only filled in for primitives. IsGroup is false for primitives and
        ' unsupported kinds, and otherwise follows canManipulate.
        Dim frame = New EditorFrame With {
            .DocumentName = If(_viewModel.CurrentFilePath Is Nothing, "Untitled", IO.Path.GetFileName(_viewModel.CurrentFilePath)),
            .DocumentPath = If(_viewModel.CurrentFilePath, ""),
            .DocumentState = DocumentStateLabel(_viewModel.Document.State),
            .Status = _viewModel.StatusText,
            .PreviewDiagnostic = _previewDiagnostic,
            .CustomProfile = If(selected IsNot Nothing AndAlso selected.Primitive = SceneNode.PrimitiveType.SweptCustom, SweepProfile.GetProfile(selected.PrimitiveParameters),
                If(selected IsNot Nothing AndAlso PrimitiveCatalog.IsCustom(selected.Primitive), CType(selected.PrimitiveParameters.Clone(), Single()), Array.Empty(Of Single)())),
            .Sweep = sweep,
            .Text = ReadText(selected),
            .SweepPreview = sweepPreview,
            .SweepPreviewSegments = usedSegments.ToArray(),
            .CustomRevolved = (selected IsNot Nothing AndAlso selected.Primitive = SceneNode.PrimitiveType.RevolvedCustom),
            .SceneIdentity = scene,
            .Revision = scene.CurrentRevision,
            .Nodes = nodes.ToArray(),
            .TotalNodeCount = total,
            .OutlinerResultCount = matched,
            .CanPaste = scene.CanPaste,
            .SelectionId = If(selected Is Nothing, Guid.Empty, selected.NodeId),
            .SelectionName = If(selected Is Nothing, "Nothing selected", If(String.IsNullOrWhiteSpace(selected.Name), "Unnamed", selected.Name)),
            .PrimitiveName = If(selected Is Nothing, "", If(selected.Kind = SceneNode.SceneNodeKind.Primitive, selected.Primitive.ToString(), If(selected.Kind = SceneNode.SceneNodeKind.Csg, "CSG", selected.Kind.ToString()))),
            .CanEdit = canEdit,
            .CanManipulate = canManipulateSelection,
            .IsSphere = (selected IsNot Nothing AndAlso selected.Primitive = SceneNode.PrimitiveType.Sphere),
            .CanUndo = scene.CanUndo,
            .CanRedo = scene.CanRedo,
            .Position = If(selected Is Nothing, Vector3.Zero, posed.Transform.Position),
            .Rotation = If(selected Is Nothing, Vector3.Zero, posed.Transform.RotationEulerDegrees),
            .Time = time,
            .Playing = _playing,
            .PoseMode = _poseMode,
            .TimelineLength = If(timeline Is Nothing, SceneNode.DefaultTimelineLength, timeline.TimelineLength),
            .TimelineFps = If(timeline Is Nothing, SceneNode.DefaultTimelineFps, timeline.TimelineFps),
            .TimelineLoop = timeline Is Nothing OrElse timeline.TimelineLoop,
            .KeyTimes = If(selected Is Nothing, Array.Empty(Of Single)(), selected.Animation.KeyTimes()),
            .ClipDriven = (selected IsNot Nothing AndAlso DrivenByClip(selected)),
            .Bones = ReadBones(pose, selected),
            .SceneObjects = ReadSceneObjects(pose, selected),
            .IsLight = (selected IsNot Nothing AndAlso selected.Kind = SceneNode.SceneNodeKind.Light),
            .IsCamera = (selected IsNot Nothing AndAlso selected.Kind = SceneNode.SceneNodeKind.Camera),
            .Dolly = If(selected Is Nothing OrElse selected.Dolly Is Nothing, Nothing, New EditorDolly(selected.Dolly.Points(), selected.Dolly.Times(), selected.Dolly.Holds(), CInt(selected.Dolly.Ease))),
            .ParentWorld = If(selected Is Nothing OrElse scene.IsRoot(selected), Matrix4x4.Identity, If(pose.Moving, PosedParentWorld(selected), scene.GetParentWorldMatrix(selected))),
            .ObjectValues = If(selected Is Nothing, Array.Empty(Of Single)(), ObjectValuesOf(selected)),
            .IsBone = (selected IsNot Nothing AndAlso selected.Kind = SceneNode.SceneNodeKind.Bone),
            .SkinRoot = If(selected Is Nothing, Guid.Empty, selected.SkinRoot),
            .SkinDepth = If(selected Is Nothing, 0, selected.SkinDepth),
            .SkinSharpness = If(selected Is Nothing, SkinBinding.DefaultSharpness, selected.SkinSharpness),
            .BoneLength = If(selected Is Nothing, 1.0F, selected.BoneLength),
            .IkTarget = If(selected Is Nothing, Guid.Empty, selected.IkTarget),
            .IkChain = If(selected Is Nothing, 2, selected.IkChain),
            .Rig = If(selected Is Nothing, New EditorRig(), ToEditorRig(selected.Rig)),
            .IsMesh = (selected IsNot Nothing AndAlso selected.Kind = SceneNode.SceneNodeKind.Mesh),
            .MeshSource = If(selected Is Nothing, "", selected.MeshSource),
            .MeshSummary = MeshSummary(selected),
            .MeshSlots = MeshSlots(selected),
            .MeshSmoothAngle = If(selected Is Nothing, 0.0F, selected.MeshSmoothAngle),
            .MeshClips = ClipsOf(selected),
            .MeshStrips = StripsOf(selected),
            .Characters = Characters(),
            .Scale = If(selected Is Nothing, Vector3.One, posed.Transform.Scale),
            .Pivot = If(selected Is Nothing, Vector3.Zero, selected.Transform.Pivot),
            .Shear = If(selected Is Nothing, Vector3.Zero, selected.Transform.Shear),
            .Radius = If(selected IsNot Nothing AndAlso selected.PrimitiveParameters.Length > 0, selected.PrimitiveParameters(0), 0.0F),
            .Parameters = ReadParameters(selected),
            .CanResetPrimitive = canResetPrimitive,
            .World = worldMatrix,
            .IsPrimitive = (selected IsNot Nothing AndAlso selected.Kind = SceneNode.SceneNodeKind.Primitive),
            .IsCsg = (selected IsNot Nothing AndAlso selected.Kind = SceneNode.SceneNodeKind.Csg),
            .CanGroupChildren = _viewModel.GroupCommand.CanExecute(Nothing),
            .CanConvertToCsg = canEdit AndAlso selected.Kind = SceneNode.SceneNodeKind.Group AndAlso selected.Children.Count >= 2,
            .CanEditParentOperation = composable,
            .CompositionHint = CompositionHint(scene, selected),
            .ParentOperation = CInt(If(selected Is Nothing, SceneNode.BooleanMode.Union, selected.BooleanOperation)),
            .ParentBlendRadius = If(selected Is Nothing, 0.0F, selected.SmoothingRadius),
            .OperandOperation = CInt(If(selected Is Nothing, SceneNode.BooleanMode.Union, selected.CsgOperation)),
            .OperandBlendRadius = If(selected Is Nothing, 0.0F, selected.CsgBlendRadius),
            .ParentBlendShape = CInt(If(selected Is Nothing, SceneNode.BlendShape.Smooth, selected.SmoothingShape)),
            .ParentBlendSteps = If(selected Is Nothing, SceneNode.DefaultBlendSteps, selected.SmoothingSteps),
            .OperandBlendShape = CInt(If(selected Is Nothing, SceneNode.BlendShape.Smooth, selected.CsgBlendShape)),
            .OperandBlendSteps = If(selected Is Nothing, SceneNode.DefaultBlendSteps, selected.CsgBlendSteps),
            .ParentEdgeSoftness = If(selected Is Nothing, 0.0F, selected.EdgeSoftness), .OperandEdgeSoftness = If(selected Is Nothing, 0.0F, selected.CsgEdgeSoftness),
            .ParentMaterialBlend = CInt(If(selected Is Nothing, SceneNode.MaterialBlend.Smooth, selected.SmoothingMaterialBlend)),
            .ParentMaterialWidth = If(selected Is Nothing, 0.0F, selected.SmoothingMaterialWidth),
            .OperandMaterialBlend = CInt(If(selected Is Nothing, SceneNode.MaterialBlend.Smooth, selected.CsgMaterialBlend)),
            .OperandMaterialWidth = If(selected Is Nothing, 0.0F, selected.CsgMaterialWidth),
            .SurfaceOffset = If(selected Is Nothing, 0.0F, selected.SelfSmoothRadius),
            .SurfaceMode = CInt(If(selected Is Nothing, SceneNode.SelfFieldMode.Round, selected.SelfFieldModeValue)),
            .OnionLayerCount = If(selected Is Nothing, 1, selected.OnionLayerCount),
            .OnionLayerSpacing = If(selected Is Nothing, TurnLead, selected.OnionLayerSpacing),
            .Elongation = If(selected Is Nothing, Vector3.Zero, selected.Elongation),
            .Extruder = If(selected Is Nothing, 0, selected.Extruder),
            .Material = If(selected Is Nothing OrElse selected.Kind <> SceneNode.SceneNodeKind.Primitive, Nothing,
            New EditorMaterial(selected.Material.Color, selected.Material.Metallic, selected.Material.Roughness, selected.Material.Emission, CInt(selected.Material.Mapping), selected.Material.Tiling, selected.Material.NormalStrength) With {
                .Maps = selected.Material.Maps(), .Transmission = selected.Material.Transmission, .RefractiveIndex = selected.Material.RefractiveIndex,
                .HeightAmount = selected.Material.HeightAmount, .HeightMid = selected.Material.HeightMid, .UvScale = selected.Material.UvScale, .UvOffset = selected.Material.UvOffset,
                .UvRotation = selected.Material.UvRotation}),
            .Deformation = If(selected Is Nothing OrElse Not SupportedKind(selected), Array.Empty(Of Single)(), selected.Deformation.ToArray),
            .IsGroup = If(selected Is Nothing OrElse selected.Kind = SceneNode.SceneNodeKind.Primitive OrElse Not SupportedKind(selected), False, canManipulate),
            .MakesSurface = canManipulate,
            .CanElongate = (selected IsNot Nothing AndAlso selected.Kind = SceneNode.SceneNodeKind.Primitive AndAlso PrimitiveCatalog.SupportsExactElongation(selected.Primitive))}
        ' The cache is stored only after the whole frame has been built, so an exception above
        ' leaves the previous cache intact.
        _frameCache = frame : _frameScene = scene : _frameNode = selected : _frameFilter = filter : _frameTime = time
        ' A fresh frame is handed out through the same WithSessionState call as a cached one,
        ' using its own values, so both paths return frames shaped the same way.
        Return frame.WithSessionState(frame.DocumentPath, frame.DocumentState, frame.Status, frame.PreviewDiagnostic, frame.CanUndo, frame.CanRedo, frame.CanPaste, frame.CanGroupChildren)
    End Function

    ''' <summary>
    ''' Returns the selection's bounds in its own local space, or Nothing when there is no
    ''' selection, the root or an unsupported kind is selected, compilation fails, or the box is
    ''' invalid or non-finite.
    ''' </summary>
    Public Function GetLocalBounds() As EditorBounds Implements IEditorSession.GetLocalBounds
        EnsureOpen()
        Dim selected = _viewModel.Scene.SelectedNode
        If selected Is Nothing OrElse _viewModel.Scene.IsRoot(selected) OrElse Not SupportedKind(selected) Then Return Nothing
        Try
            ' The clone has an identity transform and is forced visible, so the compiled box
            ' measures the shape alone and a hidden node still yields bounds.
            Dim isolated = selected.DeepClone(False)
            isolated.Transform = New TransformComponent
            isolated.IsVisible = True
            Dim cs = SceneCompiler.Compile({isolated}, Nothing), bounds = FramingBounds(cs)
            ' When any compiled instruction has a material HeightReach above zero, the clone is
            ' recompiled at its full world transform, keeping its pivot. The resulting box is then
            ' carried back into local space through the inverse world matrix.
            If cs.Instructions.Any(Function(instruction) instruction.Material.HeightReach > 0.0F) Then
                Dim inv As Matrix4x4
                ' A non-invertible world matrix, or one TrySetMatrix cannot decompose, yields
                ' Nothing rather than a distorted box.
                If Not Matrix4x4.Invert(_viewModel.Scene.GetWorldMatrix(selected), inv) Then Return Nothing
                Dim moved = New TransformComponent With {.Pivot = selected.Transform.Pivot}
                If Not moved.TrySetMatrix(_viewModel.Scene.GetWorldMatrix(selected), Nothing, True) Then Return Nothing
                isolated.Transform = moved
                bounds = BoundingBox.TransformAABB(FramingBounds(SceneCompiler.Compile({isolated}, Nothing)), inv)
            End If
            If bounds.IsValid() AndAlso bounds.IsFinite Then Return New EditorBounds(bounds.Min, bounds.Max, "")
        Catch ex As SceneCompilationException
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Always returns an EditorBounds. An empty message marks a usable box, and any failure comes
    ''' back as a zero box carrying a user-facing message.
    ''' </summary>
    Public Function GetFramingBounds(entireScene As Boolean) As EditorBounds Implements IEditorSession.GetFramingBounds
        EnsureOpen()
        Dim scene = _viewModel.Scene
        ' Framing is refused while an edit is in progress.
        If scene.IsEditing Then Return New EditorBounds(Vector3.Zero, Vector3.Zero, "Finish the active edit before framing the view.")
        Try
            SceneCompiler.ValidateTree(scene.RootNodes)
            Dim bounds As BoundingBox
            If entireScene Then
                bounds = FramingBounds(SceneCompiler.Compile(scene.GetSnapshot(), Nothing))
            Else
                Dim selected = scene.SelectedNode
                If selected Is Nothing Then Return New EditorBounds(Vector3.Zero, Vector3.Zero, "Select an object to frame.")
                If Not EffectiveVisibility(scene, selected) Then Return New EditorBounds(Vector3.Zero, Vector3.Zero, "The selection is hidden. Show it before framing.")
                ' Rebuilds only the chain from the selection up to the root. Each ancestor becomes
                ' a bare node carrying just its name, visibility and transform, so siblings and
                ' ancestor operations do not affect the box. Selection C under B under A compiles
                ' as A'(B'(C)).
                Dim foreground = selected.DeepClone(True), ancestor = scene.GetParent(selected)
                While ancestor IsNot Nothing
                    Dim wrapper = New SceneNode(ancestor.Name) With {.IsVisible = ancestor.IsVisible,
                        .Transform = New TransformComponent With {.Position = ancestor.Transform.Position,
                        .RotationEulerDegrees = ancestor.Transform.RotationEulerDegrees, .Scale = ancestor.Transform.Scale,
                        .Pivot = ancestor.Transform.Pivot, .Shear = ancestor.Transform.Shear}}
                    wrapper.Children.Add(foreground)
                    foreground = wrapper
                    ancestor = scene.GetParent(ancestor)
                End While
                bounds = FramingBounds(SceneCompiler.Compile({foreground}, Nothing))
            End If
            ' Invalid bounds mean nothing visible was compiled. FramingBounds has already tried
            ' the loose box before the infinite case below is reported.
            If Not bounds.IsValid() Then Return New EditorBounds(Vector3.Zero, Vector3.Zero, "There is no visible geometry to frame.")
            If Not bounds.IsFinite Then Return New EditorBounds(Vector3.Zero, Vector3.Zero, "These bounds are unbounded or unresolved. Frame an individual finite operand instead.")
            Return New EditorBounds(bounds.Min, bounds.Max, "")
        Catch ex As Exception
            Return New EditorBounds(Vector3.Zero, Vector3.Zero, $"Cannot frame this model: {ex.Message}")
        End Try
    End Function

    ''' <summary>
    ''' Sphere-traces a ray against the posed scene and returns whether a surface was reached and
    ''' where.
    ''' </summary>
    Public Function TraceSurface(origin As Vector3, direction As Vector3) As EditorSurfaceHit Implements IEditorSession.TraceSurface
        EnsureOpen()
        Validate(origin)
        Validate(direction)
        ' A near-zero direction cannot be normalised, so it is reported as a miss.
        If direction.LengthSquared() < 1.0E-12F Then Return New EditorSurfaceHit(False, Vector3.Zero)
        direction = Vector3.Normalize(direction)
        Dim scene = _viewModel.Scene
        ' The compiled posed snapshot is reused until the scene object, its revision or the
        ' animation time changes, so repeated hover traces avoid recompiling.
        If _traceScene Is Nothing OrElse Not ReferenceEquals(_traceIdentity, scene) OrElse _traceRevision <> scene.CurrentRevision OrElse _traceTime <> AnimationTime Then
            _traceTime = AnimationTime
            _traceScene = SceneCompiler.Compile(PosedSnapshot(), Nothing)
            _traceIdentity = scene
            _traceRevision = scene.CurrentRevision
        End If
        If _traceScene.InstructionCount = 0 Then Return New EditorSurfaceHit(False, Vector3.Zero)
        Dim bounds = _traceScene.LooseBounds
        ' The march stops past the far side of the loose bounds. An origin 10 units from the
        ' centre of a 2×2×2 box gives a limit of about 10 + 3.46 = 13.46. Unbounded scenes use a
        ' fixed 10000.
        Dim limit = If(bounds.IsFinite, Vector3.Distance(origin, bounds.Center) + bounds.Size.Length(), 10000.0F)
        Dim travelled = 0.0F
        For stepIndex = 1 To 2000
            Dim point = origin + direction * travelled
            Dim distance = _traceScene.GetDistance(point)
            ' Tolerance grows with distance travelled: 0.00002 at the origin and about 0.002 after
            ' 100 units, which keeps far hits from stalling on precision.
            Dim tolerance = 0.00002F * (1.0F + travelled)
            ' An origin already well inside a surface (distance at or below -tolerance on the
            ' first step, with nothing travelled) returns the point but reports no hit.
            If distance < tolerance Then Return New EditorSurfaceHit(travelled > 0.0F OrElse distance > -tolerance, point)
            ' Each step advances by the sampled field distance, so progress shrinks near surfaces
            ' and the loop is bounded by 2000 steps.
            travelled += distance
            If travelled > limit Then Exit For
        Next
        Return New EditorSurfaceHit(False, Vector3.Zero)
    End Function

    ''' <summary>
    ''' Exact bounds are kept unless they are valid but infinite while the loose bounds are finite.
    ''' Invalid bounds pass through unchanged so callers can report missing geometry.
    ''' </summary>
    Private Shared Function FramingBounds(compiled As CompiledScene) As BoundingBox
        Dim bounds = compiled.GetBounds()
        Return If(bounds.IsValid() AndAlso Not bounds.IsFinite AndAlso compiled.LooseBounds.IsFinite, compiled.LooseBounds, bounds)
    End Function

    ''' <summary>
    ''' Groups, meshes, primitives, CSG nodes, bones, lights and cameras are accepted; every other
    ''' kind is rejected for editing and framing.
    ''' </summary>
    Private Shared Function SupportedKind(node As SceneNode) As Boolean
        Return node.Kind = SceneNode.SceneNodeKind.Group OrElse node.Kind = SceneNode.SceneNodeKind.Mesh OrElse node.Kind = SceneNode.SceneNodeKind.Primitive OrElse
            node.Kind = SceneNode.SceneNodeKind.Csg OrElse node.Kind = SceneNode.SceneNodeKind.Bone OrElse IsSceneObject(node)
    End Function

    Private Shared Function HoldsPrimitive(node As SceneNode) As Boolean
        ' Recurses through all descendants, so a primitive at any depth counts.
        Return node.Kind = SceneNode.SceneNodeKind.Primitive OrElse node.Children.Any(AddressOf HoldsPrimitive)
    End Function

    Private Shared Function IsSceneObject(node As SceneNode) As Boolean
        Return node.Kind = SceneNode.SceneNodeKind.Light OrElse node.Kind = SceneNode.SceneNodeKind.Camera
    End Function

    ''' <summary>
    ''' A node composes with what precedes it only when its parent is not a CSG node and either the
    ''' parent is a primitive or the node is not the first child. Index 1 in a group qualifies;
    ''' index 0 does not.
    ''' </summary>
    Private Shared Function CanCompose(scene As SceneViewModel, node As SceneNode) As Boolean
        Dim parent = scene.GetParent(node)
        Return parent IsNot Nothing AndAlso parent.Kind <> SceneNode.SceneNodeKind.Csg AndAlso
            (parent.Kind = SceneNode.SceneNodeKind.Primitive OrElse parent.Children.IndexOf(node) > 0)
    End Function

    ''' <summary>
    ''' Checks run in priority order: no selection, unsupported kind, root, CSG parent, then
    ''' composability. The first match decides the hint.
    ''' </summary>
    Private Shared Function CompositionHint(scene As SceneViewModel, node As SceneNode) As String
        If node Is Nothing Then Return "Select an object to edit."
        If Not SupportedKind(node) Then Return "This node kind is not supported by the renderer."
        If scene.IsRoot(node) Then Return "Scene root. Use Add > Group children to organize operands."
        Dim parent = scene.GetParent(node)
        If parent IsNot Nothing AndAlso parent.Kind = SceneNode.SceneNodeKind.Csg Then Return "The parent CSG controls this operand's operation and blend."
        Return If(CanCompose(scene, node), "Combine with the preceding surface in the parent.", "The first operand establishes the starting surface.")
    End Function
End Class
End Namespace
