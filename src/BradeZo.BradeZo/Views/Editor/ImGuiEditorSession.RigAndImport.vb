' Rigging, skinning, dolly and import commands for the editor session. Each public setter checks
' all of its input before assigning anything to the node from CurrentNode(), so a thrown exception
' leaves that node as it was. Commands that add or move nodes fill a small helper object and hand
' one of its methods to the scene's ApplyEdit, then read fields the helper set to compose the
' status text. CreateBody and ImportModel call FinishOwnedEditAndRequireIdle before they touch the
' scene.
Imports System.Numerics

Imports BradeZo.MeshImport
Imports BradeZo.BradeZo.Core.Scene.SceneGraph
Imports BradeZo.BradeZo.ViewModels
Imports BradeZo.UiInterop

Namespace Views.Editor

    Partial Public NotInheritable Class ImGuiEditorSession
        Implements IEditorSession, IDisposable


        ''' <summary>
        ''' Computes the parent-local matrix for a bone so that it takes the position and facing
        ''' given by value while keeping the scale of its posed transform. Returns False for a
        ''' non-bone, for a bone with a nonzero pivot, or when Facing or Decompose fails; local is
        ''' not assigned on those paths.
        ''' </summary>
        Private Function NearestBoneLocal(ByVal node As SceneNode, ByVal value As Matrix4x4,
                                            ByVal parent As Matrix4x4, ByVal parentInverse As Matrix4x4,
                                            ByRef local As Matrix4x4) As Boolean
            If node.Kind <> SceneNode.SceneNodeKind.Bone OrElse node.Transform.Pivot <> Vector3.Zero Then Return False

            ' Uses the node's entry in the current pose when there is one, otherwise the node
            ' itself, so the posed rotation and scale are the starting point.
            Dim posed = CurrentPose().Find(node.NodeId)
            Dim rest = (If(posed, node)).Transform.ToMatrix()

            Dim leftRotation As Matrix4x4, rightRotation As Matrix4x4, parentRotation As Matrix4x4
            Dim scale As Vector3, rotation As Quaternion, translation As Vector3
            ' Three Facing results feed the product below: the bone's world matrix (rest *
            ' parent), the requested value, and the parent. Decompose of rest supplies the kept
            ' scale and rotation.
            If Not Facing(rest * parent, leftRotation) OrElse Not Facing(value, rightRotation) OrElse
               Not Facing(parent, parentRotation) OrElse
               Not Matrix4x4.Decompose(rest, scale, rotation, translation) Then Return False

            ' Read left to right under System.Numerics row-vector order: the posed rotation is
            ' carried into world space by parentRotation, leftRotation's transpose is applied,
            ' rightRotation is applied, and parentRotation's transpose returns the result to
            ' parent space. The transposes undo leftRotation and parentRotation when these are
            ' pure rotations.
            Dim oriented = Matrix4x4.CreateFromQuaternion(rotation) * parentRotation *
                           Matrix4x4.Transpose(leftRotation) * rightRotation * Matrix4x4.Transpose(parentRotation)
            ' The translation is value's world position carried into parent space by
            ' parentInverse, so the bone sits at value.Translation in world space.
            local = Matrix4x4.CreateScale(scale) * oriented *
                    Matrix4x4.CreateTranslation(Vector3.Transform(value.Translation, parentInverse))
            ' A result with NaN or infinite entries counts as failure even though local has
            ' already been written.
            Return SceneCompiler.MatrixFinite(local)
        End Function

        ''' <summary> The world space the posed parent of a node works in, as the compiler composed it. </summary>
        Private Function PosedParentWorld(ByVal node As SceneNode) As Matrix4x4
            ' Returns Identity when the node is absent from the pose, has no entry in Parents, or
            ' is mapped to Nothing. The last case covers a root node.
            Dim pose = CurrentPose()
            Dim posed = pose.Find(node.NodeId)
            Dim parent As SceneNode = Nothing

            If posed Is Nothing OrElse Not pose.Parents.TryGetValue(posed, parent) OrElse parent Is Nothing Then _
                Return Matrix4x4.Identity

            Return pose.World(parent)
        End Function

        ''' <summary>
        ''' Checks run in a fixed order: length, chain size, bone selection, then the IK target. The
        ''' three assignments follow only after every check passes.
        ''' </summary>
        Public Sub SetBone(ByVal length As Single, ByVal ikTarget As Guid, ByVal ikChain As Integer) _
            Implements IEditorSession.SetBone
            ' NaN and infinities fail IsFinite. Finite lengths must lie between 0.0001 and
            ' 1000000.
            If Not Single.IsFinite(length) OrElse length < 0.0001F OrElse
               length > 1000000.0F Then _
                Throw New ArgumentOutOfRangeException(NameOf(length), "A bone's length must be positive.")

            If ikChain < 1 OrElse ikChain > AnimationPose.MaxIkChain Then _
                Throw New ArgumentOutOfRangeException(NameOf(ikChain), "An IK chain has 1 to 16 bones.")

            Dim node = CurrentNode()
            If node.Kind <> SceneNode.SceneNodeKind.Bone Then _
                Throw New InvalidOperationException("Select a bone.")

            ' Guid.Empty means no IK target and is stored as such. Any other id must name a node
            ' found under the scene roots that is not the bone itself.
            If ikTarget <> Guid.Empty Then
                Dim target = Find(_viewModel.Scene.RootNodes, ikTarget)
                If target Is Nothing OrElse ReferenceEquals(target, node) Then _
                    Throw New InvalidOperationException("Choose another node of the scene as the IK target.")
            End If

            node.BoneLength = length
            node.IkTarget = ikTarget
            node.IkChain = ikChain
        End Sub

        ''' <summary>
        ''' Copies the rig's fields into the editor-facing type, converting each NodeConstraint from
        ''' Constraints() into an EditorConstraint with the same kind, target and influence.
        ''' </summary>
        Private Shared Function ToEditorRig(ByVal rig As NodeRig) As EditorRig
            Return New EditorRig With {
                .IkPole = rig.IkPole,
                .IkOrient = rig.IkOrient,
                .Limited = rig.Limited,
                .LimitMin = rig.LimitMin,
                .LimitMax = rig.LimitMax,
                .Constraints = rig.Constraints() _
                        .Select(Function(c) New EditorConstraint(c.Kind, c.Target, c.Influence)).ToArray()
            }
        End Function

        Public Sub SetRig(ByVal rig As EditorRig) Implements IEditorSession.SetRig
            ' The context carries the session and the selected node. IsValidRigReference reads
            ' them when it checks the pole and constraint targets.
            Dim context As New RigEditContext(Nothing)
            context.Session = Me
            If rig Is Nothing Then _
                Throw New ArgumentNullException(NameOf(rig))

            context.Node = CurrentNode()

            Dim referencedOk As New Func(Of Guid, Boolean)(AddressOf context.IsValidRigReference)

            If Not referencedOk.Invoke(rig.IkPole) Then _
                Throw New InvalidOperationException("Choose another node of the scene as the pole target.")

            ' A null constraint array is treated as an empty one. Rigs without constraints
            ' therefore still go through the pole and ValidationError checks.
            Dim constraints = If(rig.Constraints, Array.Empty(Of EditorConstraint)())

            For Each constraint In constraints
                ' Restricting Kind to 0..2 before the CByte conversion below keeps that conversion
                ' in range. A null entry is rejected here as well.
                If constraint Is Nothing OrElse constraint.Kind < 0 OrElse constraint.Kind > 2 Then _
                    Throw New ArgumentOutOfRangeException(NameOf(rig), "Unknown constraint.")

                If Not referencedOk.Invoke(constraint.Target) Then _
                    Throw New InvalidOperationException("A constraint's target must be another node of the scene.")
            Next

            Dim converted As New NodeRig(rig.IkPole, rig.IkOrient, rig.Limited,
                                         rig.LimitMin, rig.LimitMax,
                                         constraints.Select(Function(c As EditorConstraint) _
                                                                New NodeConstraint(CType(CByte(c.Kind), ConstraintKind), c.Target,
                                                                                   c.Influence)))

            ' NodeRig's own ValidationError covers any further rule, such as limit ranges. A
            ' non-null message becomes the exception text.
            Dim violation = converted.ValidationError()
            If violation IsNot Nothing Then _
                Throw New ArgumentOutOfRangeException(NameOf(rig), violation)

            ' Runs only when IK orient is being switched on, not when it is already on, and only
            ' for a bone with an IK target. It turns the target so that the target's world
            ' rotation matches the bone's current rest rotation, taken from Transform and
            ' GetParentWorldMatrix rather than from the pose.
            If converted.IkOrient AndAlso Not context.Node.Rig.IkOrient AndAlso
               context.Node.Kind = SceneNode.SceneNodeKind.Bone AndAlso context.Node.IkTarget <> Guid.Empty Then
                Dim target = Find(_viewModel.Scene.RootNodes, context.Node.IkTarget)
                If target IsNot Nothing Then
                    Dim original = context.Node.Transform.ToMatrix() * _viewModel.Scene.GetParentWorldMatrix(context.Node)
                    Dim worldToTarget As Matrix4x4
                    ' If the target's parent world matrix cannot be inverted, the target keeps its
                    ' rotation, but the new rig is still stored.
                    If Matrix4x4.Invert(_viewModel.Scene.GetParentWorldMatrix(target), worldToTarget) Then
                        Dim boneRotation = original
                        boneRotation.Translation = Vector3.Zero
                        ' Translation is cleared before and after the product so that only
                        ' rotation (and any scale) reaches Degrees, which also receives the
                        ' target's current angles.
                        Dim value = boneRotation * worldToTarget
                        value.Translation = Vector3.Zero
                        target.Transform.RotationEulerDegrees = Degrees(value, target.Transform.RotationEulerDegrees)
                    End If
                End If
            End If

            ' The rig is replaced last, after every check has passed.
            context.Node.Rig = converted
        End Sub

        Public Sub SetSkinDepth(ByVal depth As Integer) Implements IEditorSession.SetSkinDepth
            ' Depth 0 means every bone; values above 32 are rejected.
            If depth < 0 OrElse depth > 32 Then _
                Throw New ArgumentOutOfRangeException(NameOf(depth),
                    String.Format("A skin's depth is 0 (every bone) to {0}.", 32))
            CurrentNode().SkinDepth = depth
        End Sub

        Public Sub SetSkin(ByVal rootBone As Guid, ByVal sharpness As Single) Implements IEditorSession.SetSkin
            ' Sharpness must be finite and within SkinBinding's MinSharpness..MaxSharpness.
            If Not Single.IsFinite(sharpness) OrElse sharpness < SkinBinding.MinSharpness OrElse
               sharpness > SkinBinding.MaxSharpness Then _
                Throw New ArgumentOutOfRangeException(NameOf(sharpness), "A skin's sharpness is between 1 and 8.")

            Dim node = CurrentNode()
            If node.Kind = SceneNode.SceneNodeKind.Bone Then _
                Throw New InvalidOperationException("A bone cannot be skinned.")

            ' Guid.Empty unbinds the skin and skips the checks. Any other id must name a bone in
            ' the scene.
            If rootBone <> Guid.Empty Then
                Dim bone = Find(_viewModel.Scene.RootNodes, rootBone)
                If bone Is Nothing OrElse bone.Kind <> SceneNode.SceneNodeKind.Bone Then _
                    Throw New InvalidOperationException("Choose a bone of the scene as the skeleton.")

                ' Walks up from the node to the root. If the chosen bone is one of its ancestors,
                ' the object lies inside the skeleton it would bend with, which is refused.
                Dim ancestor = _viewModel.Scene.GetParent(node)
                While ancestor IsNot Nothing
                    If ReferenceEquals(ancestor, bone) Then _
                        Throw New InvalidOperationException("Move the object out of the skeleton before skinning it to it.")
                    ancestor = _viewModel.Scene.GetParent(ancestor)
                End While
            End If

            node.SkinRoot = rootBone
            node.SkinSharpness = sharpness
        End Sub

        Private Sub CreateBoneBeside(ByVal shape As SceneNode)
            ' SkinRootAssigned starts False and is read only after ApplyEdit, so the longer
            ' message appears only when CreateBoneFromSource set it.
            Dim edit As New BoneBesideEdit()
            edit.Source = shape
            edit.ViewModel = _viewModel.Scene
            edit.SkinRootAssigned = False
            edit.ViewModel.ApplyEdit(New Action(AddressOf edit.CreateBoneFromSource))
            _viewModel.StatusText = "Created a bone at '" & edit.Source.Name & "'" &
                If(edit.SkinRootAssigned, ", which now bends with it. Pose it in pose mode (P).", ".")
        End Sub

        Private Sub CreateBone(ByVal parent As SceneNode)
            ' Same pattern as CreateBoneBeside, except that the bone is added as a child of parent
            ' through AddBoneChild.
            Dim addition As New BoneAddition()
            addition.Target = parent
            addition.ViewModel = _viewModel.Scene
            addition.SkinRootAssigned = False
            addition.ViewModel.ApplyEdit(New Action(AddressOf addition.AddBoneChild))
            _viewModel.StatusText = "Created a bone inside '" & addition.Target.Name & "'" &
                If(addition.SkinRootAssigned, ", which now bends with it. Pose it in pose mode (P).", ".")
        End Sub

        Public Sub SetDolly(ByVal dolly As EditorDolly) Implements IEditorSession.SetDolly
            ' The bone check comes before the null test, so even clearing a dolly is refused on a
            ' bone.
            Dim node = CurrentNode()
            If node.Kind = SceneNode.SceneNodeKind.Bone Then _
                Throw New InvalidOperationException("A bone cannot follow a dolly track.")

            If dolly Is Nothing Then
                node.Dolly = Nothing
                Return
            End If

            ' Ease is limited to 0..2 before the CByte conversion to KeyEase.
            If dolly.Ease < 0 OrElse dolly.Ease > 2 Then _
                Throw New ArgumentOutOfRangeException(NameOf(dolly), "Unknown dolly easing.")

            ' Null arrays become empty ones. Whether empty or mismatched point, time and hold
            ' lists are acceptable is left to CameraDolly.ValidationError.
            Dim track As New CameraDolly(If(dolly.Points, Array.Empty(Of Vector3)()),
                                         If(dolly.Times, Array.Empty(Of Single)()),
                                         If(dolly.Holds, Array.Empty(Of Single)()),
                                         CType(CByte(dolly.Ease), KeyEase))

            Dim violation = track.ValidationError()
            If violation IsNot Nothing Then _
                Throw New ArgumentException(violation, NameOf(dolly))

            node.Dolly = track
        End Sub

        Private Function IsIkTarget(ByVal node As SceneNode) As Boolean
            ' VisitChild holds SearchIkChain as a delegate, and each scene root is passed through
            ' it. Found is read only after every root has been visited. The loop does not stop
            ' early once Found becomes True.
            Dim search As New IkTargetSearch(Nothing)
            search.Effector = node
            search.Found = False
            search.VisitChild = New Action(Of SceneNode)(AddressOf search.SearchIkChain)

            For Each root In _viewModel.Scene.RootNodes
                search.VisitChild.Invoke(root)
            Next

            Return search.Found
        End Function

        Private Sub CreateSkeleton(ByVal template As SkeletonTemplate)
            Dim mover As New ChildrenMover(Nothing)
            mover.ViewModel = _viewModel.Scene
            ' The template's nodes are built outside the scene. MoveChildrenToGroup then brings
            ' them in within a single ApplyEdit.
            mover.Source = SkeletonTemplates.Build(template)
            mover.ViewModel.ApplyEdit(New Action(AddressOf mover.MoveChildrenToGroup))
            _viewModel.StatusText = String.Format(
                "Created a {0} skeleton. Move an IK target (the rings at the limbs' ends) to pose a limb; key it on the timeline to animate.",
                SkeletonTemplates.Names(CInt(template)).ToLowerInvariant())
        End Sub

        Private Sub CreateBody()
            Dim context As New BodyBuildContext(Nothing)
            FinishOwnedEditAndRequireIdle()
            context.ViewModel = _viewModel.Scene

            Dim selected As SceneNode = context.ViewModel.SelectedNode
            If selected Is Nothing Then _
                Throw New InvalidOperationException("Select a skeleton (its group or a bone) to build a body for it.")

            context.RigBones = New List(Of SceneNode)()

            ' With a bone selected, the loop climbs to the topmost bone of its chain, so the body
            ' covers the whole skeleton rather than the branch below the selection.
            If selected.Kind = SceneNode.SceneNodeKind.Bone Then
                Dim root As SceneNode = selected
                Dim ancestor As SceneNode = context.ViewModel.GetParent(root)
                While ancestor IsNot Nothing AndAlso ancestor.Kind = SceneNode.SceneNodeKind.Bone
                    root = ancestor
                    ancestor = context.ViewModel.GetParent(root)
                End While
                context.RigBones.Add(root)
            Else
                ' With a group selected, SplitChildren runs from the selection and is expected to
                ' fill RigBones through the Builder context.
                Dim collector As New BodyCollectContext(Nothing)
                collector.Builder = context
                collector.VisitNonBone = New Action(Of SceneNode)(AddressOf collector.SplitChildren)
                collector.VisitNonBone.Invoke(selected)
            End If

            If context.RigBones.Count = 0 Then _
                Throw New InvalidOperationException("The selection holds no bones: select a skeleton to build a body for it.")

            ' CollectBones is run from each rig root to fill Bones. BuildBody then receives one
            ' (String, Matrix4x4, Single) description per collected bone, produced by
            ' DescribeBone.
            context.Bones = New List(Of SceneNode)()
            context.VisitNode = New Action(Of SceneNode)(AddressOf context.CollectBones)

            For Each bone In context.RigBones
                context.VisitNode.Invoke(bone)
            Next

            context.WorldMatrixOf = New Func(Of SceneNode, Matrix4x4)(AddressOf context.ComputeWorldMatrix)
            context.Meshes = SkeletonTemplates.BuildBody(
                context.Bones.Select(New Func(Of SceneNode, (String, Matrix4x4, Single))(AddressOf context.DescribeBone)).ToList())
            ' With a bone selected, the body's parent is the parent of the topmost bone, which may
            ' be Nothing for a root skeleton. With a group selected, the parent is the group
            ' itself.
            context.RigRoot = If(selected.Kind = SceneNode.SceneNodeKind.Bone,
                                 context.ViewModel.GetParent(context.RigBones(0)), selected)
            context.Parent = context.RigRoot

            ' CorrectionMatrix is the inverse of the parent's world matrix (its local transform
            ' times its parent's world), or Identity when there is no parent. A singular matrix
            ' throws here, before ApplyEdit, so the scene is left unchanged.
            If Not Matrix4x4.Invert(If(context.Parent Is Nothing, Matrix4x4.Identity,
                                       context.Parent.Transform.ToMatrix() * context.ViewModel.GetParentWorldMatrix(context.Parent)),
                                    context.CorrectionMatrix) Then _
                Throw New InvalidOperationException("The skeleton's group cannot be inverted.")

            context.ViewModel.ApplyEdit(New Action(AddressOf context.BuildBodyGroup))
            _viewModel.StatusText = String.Format(
                "Built a body of {0} parts skinned to the skeleton. Pose the skeleton (P) and the body bends with it; edit, recolour or replace any part.",
                context.Meshes.Count)
        End Sub

        ''' <summary>
        ''' Returns an empty string for Nothing or a non-mesh node. Otherwise it returns a one-line
        ''' description of the model file, or a message when the file cannot be loaded.
        ''' </summary>
        Private Shared Function MeshSummary(ByVal node As SceneNode) As String
            If node Is Nothing OrElse node.Kind <> SceneNode.SceneNodeKind.Mesh Then Return ""

            Dim asset = MeshAsset.TryLoad(node.MeshSource)
            If asset Is Nothing Then _
                Return "The model file cannot be read: it has moved, or is not a model Assimp knows."

            Dim clip As ImportedClip = asset.Imported.Clip
            ' For example, 12000 triangles, 20 joints and 3 materials with a 2.5 s clip named Walk
            ' give "12,000 triangles, 20 joints, 3 material(s); animation 'Walk' of 2.5 s." under
            ' an invariant-style culture.
            Return String.Format("{0:N0} triangles, {1} joints, {2} material(s)",
                                 asset.TriangleCount, asset.Imported.Joints.Count, asset.Materials.Length) &
                   If(clip Is Nothing, ".", String.Format("; animation '{0}' of {1:0.##} s.", clip.Name, clip.Duration))
        End Function

        Public Sub ImportModel(ByVal path As String) Implements IEditorSession.ImportModel
            Dim insertion As New InsertAndFitNode()
            insertion.Session = Me
            FinishOwnedEditAndRequireIdle()

            Dim asset = MeshAsset.Load(path)
            Dim baseName = System.IO.Path.GetFileNameWithoutExtension(asset.Source)
            ' Target is cleared before BuildCharacter receives it. The lines after read
            ' MeshJoints, MeshClips and MeshStrips from it.
            insertion.Target = Nothing
            insertion.Node = BuildCharacter(asset, baseName, insertion.Target)

            Dim clip As ImportedClip = asset.Imported.Clip
            ' A clip is attached only when the mesh has joints. The clip falls back to the file's
            ' base name when its own name is blank, and the strip's duration is at least 0.01.
            If clip IsNot Nothing AndAlso insertion.Target.MeshJoints.Length > 0 Then
                insertion.Target.MeshClips = New AnimationClip() {
                    New AnimationClip(If(String.IsNullOrWhiteSpace(clip.Name), baseName, clip.Name), asset.Source)}
                insertion.Target.MeshStrips = New ClipStrip() {
                    New ClipStrip(0, 0.0F, MathF.Max(clip.Duration, 0.01F), 0.0F, 1.0F, False, False)}
            End If

            insertion.ViewModel = _viewModel.Scene
            insertion.ViewModel.ApplyEdit(New Action(AddressOf insertion.InsertAndFit))
            ' The bone count reported is the number of mesh joints on Target.
            _viewModel.StatusText = String.Format("Imported '{0}': {1:N0} triangles, {2} bones, {3} material(s)",
                                                  baseName, asset.TriangleCount, insertion.Target.MeshJoints.Length,
                                                  asset.Materials.Length) &
                If(clip Is Nothing, ".",
                   String.Format(", and its animation ({0:0.##} s) as a clip on the timeline. Play the timeline to see it.",
                                 clip.Duration))
        End Sub

        ''' <summary>
        ''' Only lengthens the timeline, never shortens it. With strips ending at 5 and 12 and a
        ''' length of 10, the length becomes 12. A strip ending at 5000 sets it to 3600, while a
        ''' length already at 20 stays at 20. Nothing happens without a timeline node or when the
        ''' mesh has no strips.
        ''' </summary>
        Private Sub FitTimeline(ByVal mesh As SceneNode)
            Dim timeline = TimelineNode()
            If timeline IsNot Nothing AndAlso mesh.MeshStrips.Length <> 0 Then
                Dim lastEnd As Single = mesh.MeshStrips.Max(Function(strip As ClipStrip) strip.End)
                If lastEnd > timeline.TimelineLength Then
                    timeline.TimelineLength = MathF.Min(lastEnd, 3600.0F)
                End If
            End If
        End Sub

    End Class

End Namespace
