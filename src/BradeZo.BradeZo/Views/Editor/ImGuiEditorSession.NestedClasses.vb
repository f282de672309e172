' Helper objects for the editor session that hold state for lambdas and scene-tree walks. The
' walkers never recurse by themselves: they handle one node and pass each child to a VisitChild or
' VisitNode delegate that the caller supplies, so the caller decides how deep the walk goes. Other
' classes work as filters and projections over clip and strip arrays, or as single actions that
' create or move nodes through the SceneViewModel and then select the result. Public fields must
' be set before a method is called. Copy constructors copy list references, so the copy and the
' original fill the same list.
Option Strict On

Imports System.IO
Imports System.Numerics
Imports BradeZo.UiInterop
Imports BradeZo.BradeZo.Core.Scene.SceneGraph
Imports BradeZo.BradeZo.ViewModels
Imports BradeZo.MeshImport
Imports BradeZo.BradeZo.Utils.IO

Namespace Views.Editor

Partial Public NotInheritable Class ImGuiEditorSession

    Partial Friend NotInheritable Class ClipLoadContext
        ''' <summary>
        ''' When Nothing, BuildEditorClip does not try to load anything and returns a clip with zero
        ''' duration, zero matches and a fixed message.
        ''' </summary>
        Public Asset As MeshAsset

        ''' <summary>
        ''' Measures a clip by loading it against Asset and copies its duration and matched count
        ''' into a new EditorClip; an empty message marks success.
        ''' </summary>
        Friend Function BuildEditorClip(clip As AnimationClip) As EditorClip
            Dim result As EditorClip
            If Asset Is Nothing Then
                result = New EditorClip(clip.Name, clip.Source, 0F, 0, "The model cannot be read.")
            Else
                Try
                    Dim loaded = ClipPlayer.Load(Asset, clip.Source)
                    result = New EditorClip(clip.Name, clip.Source, loaded.Duration, loaded.Matched, "")
                Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is InvalidDataException OrElse TypeOf ex Is InvalidOperationException OrElse TypeOf ex Is ArgumentException OrElse TypeOf ex Is UnauthorizedAccessException
                    result = New EditorClip(clip.Name, clip.Source, 0F, 0, ex.Message)
                End Try
            End If
            Return result
        End Function
    End Class

    ''' <summary>
    ''' Gathers every mesh node that has at least one clip into Listed, which must already exist,
    ''' and hands each child to VisitChild.
    ''' </summary>
    Friend NotInheritable Class CharacterCollector
        Public Listed As List(Of EditorCharacter)
        Public VisitChild As Action(Of SceneNode)

        Public Sub New(other As CharacterCollector)
            If other IsNot Nothing Then
                Listed = other.Listed
                VisitChild = other.VisitChild
            End If
        End Sub

        Friend Sub CollectCharacters(item As SceneNode)
            ' Meshes without clips are skipped but their children are still visited.
            If item.Kind = SceneNode.SceneNodeKind.Mesh AndAlso item.MeshClips.Length > 0 Then
                Listed.Add(New EditorCharacter(item.NodeId, item.Name, ClipsOf(item), StripsOf(item)))
            End If
            For Each child In item.Children
                VisitChild(child)
            Next
        End Sub
    End Class

    ''' <summary>
    ''' The three functions together handle removing the clip at ClipIndex. For example, with
    ''' ClipIndex 1 and strips on clips 0, 1 and 2, IsOtherClip drops the strip on clip 1,
    ''' ShiftClipIndex turns 2 into 1 and leaves 0 alone, and IsNotRemovedIndex drops the clip
    ''' itself. The filter must run before the shift, because a strip shifted from 2 to 1 would
    ''' otherwise be dropped as well.
    ''' </summary>
    Friend NotInheritable Class ClipIndexFilter
        Public ClipIndex As Integer

        Public Sub New()
        End Sub

        Friend Function IsOtherClip(strip As ClipStrip) As Boolean
            Return Not (strip.Clip = ClipIndex)
        End Function

        Friend Function ShiftClipIndex(strip As ClipStrip) As ClipStrip
            ' Only the clip index changes; start, length, trim, speed, repeats and in-place flag
            ' are copied unchanged.
            Return If(strip.Clip > ClipIndex, New ClipStrip(strip.Clip - 1, strip.Start, strip.Length, strip.Trim, strip.Speed, strip.Repeats, strip.InPlace), strip)
        End Function

        Friend Function IsNotRemovedIndex(item As AnimationClip, index As Integer) As Boolean
            Return Not (index = ClipIndex)
        End Function
    End Class

    Friend NotInheritable Class RemoveStripContext
        Public RemovedIndex As Integer

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Matches by position, not by value, so only the strip at RemovedIndex is dropped even if
        ''' another strip is equal to it.
        ''' </summary>
        Friend Function IsKeptStrip(item As ClipStrip, index As Integer) As Boolean
            Return Not (index = RemovedIndex)
        End Function
    End Class

    ''' <summary>
    ''' Detects whether any mesh that has strips lists Target among its joints. Target must be set
    ''' before SearchJoint runs.
    ''' </summary>
    Friend NotInheritable Class BoneDriveScan
        Public Found As Boolean
        Public Target As SceneNode
        Public VisitChild As Action(Of SceneNode)

        Public Sub New(other As BoneDriveScan)
            If other IsNot Nothing Then
                Found = other.Found
                Target = other.Target
                VisitChild = other.VisitChild
            End If
        End Sub

        Friend Sub SearchJoint(item As SceneNode)
            ' Once Found is true, every later call returns at once, so the rest of the walk costs
            ' almost nothing.
            If Not Found Then
                If item.Kind = SceneNode.SceneNodeKind.Mesh AndAlso item.MeshStrips.Length > 0 AndAlso item.MeshJoints.Contains(Target.NodeId) Then
                    Found = True
                    ' Returns without visiting the children of the matching mesh, since the answer
                    ' is already known.
                    Return
                End If
                For Each child In item.Children
                    VisitChild(child)
                Next
            End If
        End Sub
    End Class

    Friend NotInheritable Class BoneNearPosition
        Public Position As Vector3
        Public Bone As SceneNode

        Public Sub New(other As BoneNearPosition)
            If other IsNot Nothing Then
                Position = other.Position
                Bone = other.Bone
            End If
        End Sub

        Friend Function IsBoneAt(child As SceneNode) As Boolean
            ' The tolerance grows with the reference bone's length but never falls below 0.001.
            ' For example, BoneLength 2.5 gives 0.0025 and BoneLength 0.4 gives 0.001. Bone must
            ' be set, because its length is read here.
            Return child.Kind = SceneNode.SceneNodeKind.Bone AndAlso Vector3.Distance(child.Transform.Position, Position) <= 0.001F * MathF.Max(1.0F, Bone.BoneLength)
        End Function
    End Class

    Friend NotInheritable Class RigEditContext
        Public Node As SceneNode
        Public Session As ImGuiEditorSession

        ''' <summary>
        ''' Copies only Node, so Session must be set afterwards before IsValidRigReference runs.
        ''' </summary>
        Public Sub New(other As RigEditContext)
            If other IsNot Nothing Then
                Node = other.Node
            End If
        End Sub

        Friend Function IsValidRigReference(id As Guid) As Boolean
            ' AndAlso binds tighter than OrElse. An empty id is always accepted; any other id must
            ' differ from Node's own id and must be found in the scene's root nodes.
            Return id = Guid.Empty OrElse id <> Node.NodeId AndAlso Find(Session._viewModel.Scene.RootNodes, id) IsNot Nothing
        End Function
    End Class

    ''' <summary>
    ''' Adds a bone beside Source under the same parent, taking Source's position and rotation.
    ''' </summary>
    Friend NotInheritable Class BoneBesideEdit
        Public ViewModel As SceneViewModel
        Public Source As SceneNode
        Public SkinRootAssigned As Boolean

        Public Sub New()
        End Sub

        Friend Sub CreateBoneFromSource()
            Dim boneNode = ViewModel.CreateEmptyGroup(ViewModel.GetParent(Source))
            boneNode.Kind = SceneNode.SceneNodeKind.Bone
            boneNode.Name = "Bone"
            boneNode.Transform.Position = Source.Transform.Position
            boneNode.Transform.RotationEulerDegrees = Source.Transform.RotationEulerDegrees
            ' An existing skin root is kept. SkinRootAssigned tells the caller whether Source was
            ' changed.
            If Source.SkinRoot = Guid.Empty Then
                Source.SkinRoot = boneNode.NodeId
                SkinRootAssigned = True
            End If
            ViewModel.SelectedNode = boneNode
        End Sub
    End Class

    Friend NotInheritable Class BoneAddition
        Public ViewModel As SceneViewModel
        Public Target As SceneNode
        Public SkinRootAssigned As Boolean

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Adds a bone as a child of Target and selects it.
        ''' </summary>
        Friend Sub AddBoneChild()
            Dim boneNode = ViewModel.CreateEmptyGroup(Target)
            boneNode.Kind = SceneNode.SceneNodeKind.Bone
            boneNode.Name = "Bone"
            If Target.Kind = SceneNode.SceneNodeKind.Bone Then
                ' Under a parent bone, the new bone starts offset by the parent's BoneLength along
                ' local Y. Under any other kind of node it stays at the origin.
                boneNode.Transform.Position = New Vector3(0, Target.BoneLength, 0)
            End If

            ' Only a non-root primitive without a skin root gets the new bone as its skin root;
            ' bones, meshes and root nodes are left alone.
            If Target.Kind = SceneNode.SceneNodeKind.Primitive AndAlso Not ViewModel.IsRoot(Target) AndAlso Target.SkinRoot = Guid.Empty Then
                Target.SkinRoot = boneNode.NodeId
                SkinRootAssigned = True
            End If

            ViewModel.SelectedNode = boneNode
        End Sub
    End Class

    ''' <summary>
    ''' Reports whether any bone in the walked tree uses Effector as its IK target. Effector must be
    ''' set.
    ''' </summary>
    Friend NotInheritable Class IkTargetSearch
        Public Found As Boolean
        Public Effector As SceneNode
        Public VisitChild As Action(Of SceneNode)

        Public Sub New(other As IkTargetSearch)
            If other IsNot Nothing Then
                Found = other.Found
                Effector = other.Effector
                VisitChild = other.VisitChild
            End If
        End Sub

        Friend Sub SearchIkChain(current As SceneNode)
            If Not Found Then
                If current.Kind = SceneNode.SceneNodeKind.Bone AndAlso current.IkTarget = Effector.NodeId Then
                    Found = True
                    Return
                End If
                For Each child In current.Children
                    VisitChild(child)
                Next
            End If
        End Sub
    End Class

    Friend NotInheritable Class ChildrenMover
        Public ViewModel As SceneViewModel
        Public Source As SceneNode

        Public Sub New(other As ChildrenMover)
            If other IsNot Nothing Then
                ViewModel = other.ViewModel
                Source = other.Source
            End If
        End Sub

        Friend Sub MoveChildrenToGroup()
            ' The new group goes under the default parent, not under Source's parent. Source stays
            ' where it was, now without children.
            Dim group As SceneNode = ViewModel.CreateEmptyGroup(ViewModel.GetDefaultParent())
            group.Name = Source.Name
            ' Looping over a copy allows Source.Children to be changed inside the loop; the
            ' children keep their order in the group.
            For Each child In Source.Children.ToList()
                Source.Children.Remove(child)
                group.Children.Add(child)
            Next
            ViewModel.SelectedNode = group
        End Sub
    End Class

    ''' <summary>
    ''' Holds the shared state for turning a rig into a body. The walks fill RigBones, Bones and
    ''' Meshes, and BuildBodyGroup then pairs each mesh with the bone at the same index.
    ''' </summary>
    Friend NotInheritable Class BodyBuildContext
        Public RigBones As List(Of SceneNode)
        Public Bones As List(Of SceneNode)
        Public VisitNode As Action(Of SceneNode)
        Public ViewModel As SceneViewModel
        Public WorldMatrixOf As Func(Of SceneNode, Matrix4x4)
        Public Parent As SceneNode
        Public RigRoot As SceneNode
        Public Meshes As List(Of SceneNode)
        Public CorrectionMatrix As Matrix4x4

        Public Sub New(other As BodyBuildContext)
            If other IsNot Nothing Then
                RigBones = other.RigBones
                Bones = other.Bones
                VisitNode = other.VisitNode
                ViewModel = other.ViewModel
                WorldMatrixOf = other.WorldMatrixOf
                Parent = other.Parent
                RigRoot = other.RigRoot
                Meshes = other.Meshes
                CorrectionMatrix = other.CorrectionMatrix
            End If
        End Sub

        ''' <summary>
        ''' Appends bones in visiting order, which sets the indexes BuildBodyGroup pairs with
        ''' Meshes.
        ''' </summary>
        Friend Sub CollectBones(node As SceneNode)
            If node.Kind = SceneNode.SceneNodeKind.Bone Then
                Bones.Add(node)
            End If
            For Each child In node.Children
                VisitNode(child)
            Next
        End Sub

        Friend Function ComputeWorldMatrix(node As SceneNode) As Matrix4x4
            ' System.Numerics uses row vectors, so the local matrix comes first and the parent's
            ' world matrix second, giving local then parent.
            Return node.Transform.ToMatrix() * ViewModel.GetParentWorldMatrix(node)
        End Function

        Friend Function DescribeBone(b As SceneNode) As (String, Matrix4x4, Single)
            Return (b.Name, WorldMatrixOf(b), b.BoneLength)
        End Function

        Friend Sub BuildBodyGroup()
            ' With no Parent set, the group goes under the view model's default parent.
            Dim bodyParent = If(Parent, ViewModel.GetDefaultParent())
            Dim group = ViewModel.CreateEmptyGroup(bodyParent)
            ' Any " rig" text is removed from the rig root's name. For example, "Arm rig" gives
            ' "Arm body"; with no rig root the name is "Body".
            group.Name = If(RigRoot Is Nothing, "Body", RigRoot.Name.Replace(" rig", "") & " body")
            ' Bones must hold at least Meshes.Count entries, because each mesh index is also used
            ' to index Bones.
            For index = 0 To Meshes.Count - 1
                Dim shape = Meshes(index)
                Dim boneNode = Bones(index)
                Dim message As String = Nothing
                ' The correction is multiplied after the shape's own matrix, so it acts in the
                ' outer frame; the message is not read.
                shape.Transform.TrySetMatrix(shape.Transform.ToMatrix() * CorrectionMatrix, message, False)
                ' This works out to 0.35 times the smallest of all primitive parameters.
                ' Parameters {2, 0.5, 1} give min(0.5, 2) × 0.35 = 0.175. A single parameter {3}
                ' makes Skip(1) empty, DefaultIfEmpty supplies 3, and the result is 1.05. At least
                ' one parameter must exist.
                shape.CsgBlendRadius = 0.35F * Math.Min(shape.PrimitiveParameters.Skip(1).DefaultIfEmpty(shape.PrimitiveParameters(0)).Min(), shape.PrimitiveParameters(0))
                Dim skinRoot = ViewModel.GetParent(boneNode)
                ' The shape is skinned to the bone's parent when that parent is a bone; otherwise
                ' it is skinned to the bone itself.
                shape.SkinRoot = If(skinRoot IsNot Nothing AndAlso skinRoot.Kind = SceneNode.SceneNodeKind.Bone, skinRoot, boneNode).NodeId
                shape.SkinDepth = 1
                group.Children.Add(shape)
            Next

            ViewModel.SelectedNode = group
        End Sub
    End Class

    ''' <summary>
    ''' Splits a node's children: bone children go straight into Builder.RigBones without going
    ''' deeper, and every other child goes to VisitNonBone.
    ''' </summary>
    Friend NotInheritable Class BodyCollectContext
        Public VisitNonBone As Action(Of SceneNode)
        Public Builder As BodyBuildContext

        ''' <summary>
        ''' Builder is not copied and must be set before SplitChildren runs.
        ''' </summary>
        Public Sub New(other As BodyCollectContext)
            If other IsNot Nothing Then
                VisitNonBone = other.VisitNonBone
            End If
        End Sub

        Friend Sub SplitChildren(node As SceneNode)
            For Each child In node.Children
                If child.Kind = SceneNode.SceneNodeKind.Bone Then
                    Builder.RigBones.Add(child)
                Else
                    VisitNonBone(child)
                End If
            Next
        End Sub
    End Class

    Friend NotInheritable Class InsertAndFitNode
        Public ViewModel As SceneViewModel
        Public Node As SceneNode
        Public Target As SceneNode
        Public Session As ImGuiEditorSession

        Public Sub New()
        End Sub

        Friend Sub InsertAndFit()
            ' A Nothing parent is passed here; NodeInsertion is the variant that takes a chosen
            ' parent.
            ViewModel.InsertNode(Node, Nothing)
            Session.FitTimeline(Target)
        End Sub
    End Class

    ''' <summary>
    ''' Maps imported joints into the placement space given by Transform. PositionLookup is not
    ''' copied by the constructor.
    ''' </summary>
    Friend NotInheritable Class JointPositionResolver
        Public Transform As Matrix4x4
        Public Joints As List(Of ImportedJoint)
        Public Positions As Vector3()
        Public PositionLookup As Func(Of Integer, Vector3)

        Public Sub New(other As JointPositionResolver)
            If other IsNot Nothing Then
                Transform = other.Transform
                Joints = other.Joints
                Positions = other.Positions
            End If
        End Sub

        Friend Function JointWorldPosition(joint As ImportedJoint) As Vector3
            ' The joint's rest world matrix is followed by Transform in row-vector order, and only
            ' the translation is kept.
            Return (joint.RestWorld * Transform).Translation
        End Function

        Friend Function PositionAt(j As Integer) As Vector3
            ' j must be a valid index into Positions.
            Return Positions(j)
        End Function
    End Class

    Friend NotInheritable Class JointPlacementState
        Public ParentIndex As Integer
        Public Source As JointPositionResolver

        Public Sub New(other As JointPlacementState)
            If other IsNot Nothing Then
                ParentIndex = other.ParentIndex
            End If
        End Sub

        ''' <summary>
        ''' Source must be set, since the copy constructor copies only ParentIndex; a joint is a
        ''' child when its parent index equals ParentIndex.
        ''' </summary>
        Friend Function IsChildOf(j As Integer) As Boolean
            Return Source.Joints(j).Parent = ParentIndex
        End Function
    End Class

    ''' <summary>
    ''' First collects every mesh that has joints into Skinned; UsesJoint then checks one of them
    ''' against Joint.
    ''' </summary>
    Friend NotInheritable Class AnimationTargetSearch
        Public Skinned As List(Of SceneNode)
        Public VisitChild As Action(Of SceneNode)
        Public Joint As SceneNode

        Public Sub New(other As AnimationTargetSearch)
            If other IsNot Nothing Then
                Skinned = other.Skinned
                VisitChild = other.VisitChild
                Joint = other.Joint
            End If
        End Sub

        Friend Sub CollectSkinnedMeshes(item As SceneNode)
            If item.Kind = SceneNode.SceneNodeKind.Mesh AndAlso item.MeshJoints.Length > 0 Then
                Skinned.Add(item)
            End If
            For Each child In item.Children
                VisitChild(child)
            Next
        End Sub

        Friend Function UsesJoint(mesh As SceneNode) As Boolean
            Return mesh.MeshJoints.Contains(Joint.NodeId)
        End Function
    End Class

    ''' <summary>
    ''' Keeps, in tree order, the walked nodes that are already in Collector.Skinned, so the
    ''' collector's walk must run first and Collector must be set by hand.
    ''' </summary>
    Friend NotInheritable Class SelectedBoneSearch
        Public Matches As List(Of SceneNode)
        Public VisitChild As Action(Of SceneNode)
        Public Collector As AnimationTargetSearch

        Public Sub New(other As SelectedBoneSearch)
            If other IsNot Nothing Then
                Matches = other.Matches
                VisitChild = other.VisitChild
            End If
        End Sub

        Friend Sub CollectMatches(item As SceneNode)
            ' List.Contains scans the whole list, so the cost grows with the number of skinned
            ' meshes.
            If Collector.Skinned.Contains(item) Then
                Matches.Add(item)
            End If
            For Each child In item.Children
                VisitChild(child)
            Next
        End Sub
    End Class

    Friend NotInheritable Class AnimationImportState
        Public Target As SceneNode
        Public ClipLabel As String
        Public ClipSource As String
        Public StartTime As Single
        Public Retargeted As RetargetedClip
        Public Session As ImGuiEditorSession

        Public Sub New()
        End Sub

        Friend Sub AppendClip()
            ' The clip is appended first, so Length - 1 on the next line points at the clip just
            ' added.
            Target.MeshClips = Target.MeshClips.Append(New AnimationClip(ClipLabel, ClipSource)).ToArray()

            ' The strip starts at StartTime with no trim, speed 1, no repeat and not in place. Its
            ' length has a floor of 0.01, so a clip with zero duration still gets a strip 0.01
            ' long.
            Target.MeshStrips = Target.MeshStrips.Append(New ClipStrip(Target.MeshClips.Length - 1, StartTime, MathF.Max(Retargeted.Duration, 0.01F), 0.0F, 1.0F, False, False)).ToArray()

            Dim timeline = Session.TimelineNode()
            ' The timeline only grows, up to 3600. For example, start 10 and duration 5 on a
            ' 12-long timeline give 15, while start 3590 and duration 20 give 3600.
            If timeline IsNot Nothing AndAlso StartTime + Retargeted.Duration > timeline.TimelineLength Then
                timeline.TimelineLength = MathF.Min(StartTime + Retargeted.Duration, 3600.0F)
            End If
        End Sub
    End Class

    Friend NotInheritable Class LightOrCameraCreator
        Public ViewModel As SceneViewModel
        Public Parent As SceneNode
        Public Name As String
        Public Kind As String

        Public Sub New()
        End Sub

        Friend Sub CreateCameraOrLight()
            Dim node = ViewModel.CreateEmptyGroup(Parent)
            node.Name = Name
            ' Any Kind other than "camera" makes a light.
            If Kind = "camera" Then
                node.Kind = SceneNode.SceneNodeKind.Camera
                node.ObjectValues = SceneObjects.DefaultCamera()
                node.Transform.Position = New Vector3(0, 1.5F, -6.0F)
            Else
                node.Kind = SceneNode.SceneNodeKind.Light
                ' "light_spot" gives a spot light and "light_sun" a sun; every other string gives
                ' a point light.
                node.ObjectValues = SceneObjects.DefaultLight(If(Kind = "light_spot", LightKind.Spot, If(Kind = "light_sun", LightKind.Sun, LightKind.Point)))
                ' Only "light_point" gets the offset position, so an unrecognised kind gets a
                ' point light at (0, 4, 0).
                node.Transform.Position = If(Kind = "light_point", New Vector3(2, 4, -2), New Vector3(0, 4, 0))
            End If
            ViewModel.SelectedNode = node
        End Sub
    End Class

    Friend NotInheritable Class AssetListingState
        Public Assets As List(Of EditorAsset)

        Public Sub New(other As AssetListingState)
            If other IsNot Nothing Then
                Assets = other.Assets
            End If
        End Sub

        Friend Sub LoadAssets(folder As String, inProject As Boolean)
            Try
                For Each entry In PrefabLibrary.List(folder)
                    ' An entry without a thumbnail path gets a stamp of zero; otherwise the stamp
                    ' is the thumbnail's UTC write time in ticks.
                    Dim stamp = If(entry.ThumbnailPath.Length = 0, 0L, File.GetLastWriteTimeUtc(entry.ThumbnailPath).Ticks)
                    Assets.Add(New EditorAsset(entry.FilePath, entry.Name, inProject, entry.ThumbnailPath, stamp, entry.IsMaterial, entry.IsCharacter))
                Next
            Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException
            End Try
        End Sub
    End Class

    Friend NotInheritable Class InspectClosure
        Public Asset As MeshAsset
        Public EditorMaterials As EditorMaterial()

        Friend Function CreateMeshSlot(slot As Integer) As EditorMeshSlot
            ' A slot the draft gives a material shows that one as changed; any other shows the
            ' model's own material.
            Dim own = If(slot < EditorMaterials.Length, EditorMaterials(slot), Nothing)
            ' slot is used to index both Asset.Imported.Materials and Asset.Materials, so it must
            ' be valid for both.
            Return New EditorMeshSlot(slot, Asset.Imported.Materials(slot).Name, If(own, ToEditorMaterial(Asset.Materials(slot))), own IsNot Nothing)
        End Function

        Friend Function LoadClip(clip As EditorClip) As EditorClip
            ' Each clip is retargeted onto the model to measure it; one that cannot be read
            ' carries the reason in place of a throw.
            Try
                Dim loaded = ClipPlayer.Load(Asset, clip.Source)
                Return New EditorClip(clip.Name, clip.Source, loaded.Duration, loaded.Matched, "")
            Catch ex As Exception When IsReadProblem(ex)
                Return New EditorClip(clip.Name, clip.Source, 0F, 0, ex.Message)
            End Try
        End Function
    End Class

    Friend NotInheritable Class CharacterThumbnailRenderer
        Public CharacterAsset As CharacterAsset

        Friend Function RenderCharacter(size As Integer) As Byte()
            ' Loading the model is not guarded here, so a load failure reaches the caller.
            Dim asset = MeshAsset.Load(CharacterAsset.Model)
            Dim mesh As SceneNode = Nothing
            ' The character stands in the opening pose of its first clip, framed to itself.
            Dim group = Dressed(CharacterAsset, asset, mesh, If(CharacterAsset.Clips.Length > 0, 0, -1))
            Dim posed = AnimationPose.Apply(New List(Of SceneNode) From {group}, 0.0F)
            ' The compile runs with no cancellation and the image is rendered at the requested
            ' size.
            Return Core.Rendering.Output.PrefabThumbnail.Render(SceneCompiler.Compile(posed, Threading.CancellationToken.None), size)
        End Function
    End Class

    Friend NotInheritable Class NodeInsertion
        Public Owner As ImGuiEditorSession
        Public SceneView As SceneViewModel
        ' The parent the node goes under; Nothing means the default parent.
        Public Destination As SceneNode
        ' The node inserted.
        Public Placed As SceneNode
        ' The mesh whose strips the timeline is fitted to.
        Public Target As SceneNode

        Friend Sub InsertAndFit()
            ' As InsertAndFitNode, but under a chosen parent: the node is inserted before the
            ' timeline is fitted, so the fit sees it.
            SceneView.InsertNode(Placed, Destination)
            Owner.FitTimeline(Target)
        End Sub
    End Class

End Class

End Namespace
