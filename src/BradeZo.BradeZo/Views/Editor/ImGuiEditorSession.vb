' Drives the editor's animation timeline and the placing of objects and bones in the viewport.
' Playback is a start moment plus a running clock. AnimationTime turns these into a looped or
' stopped moment, and that moment feeds a cached PoseState, rebuilt only when the scene, its
' revision or the moment changes. Keying methods get the selection through KeyableSelection, which
' first finishes any owned edit, then change the scene inside ApplyEdit. Place, PlaceShown and
' PlaceMatrix send a new value down a path chosen by the node: a mesh carried by a pose, a dolly,
' a bone being posed or moved at rest, or an ordinary node that is auto-keyed once it has keys.
Imports System.Numerics
Imports System.Threading
Imports BradeZo.BradeZo.Core.Export.Slicing
Imports BradeZo.BradeZo.Core.Scene.SceneGraph
Imports BradeZo.BradeZo.Core.SDF.Evaluation
Imports BradeZo.BradeZo.Utils.Math
Imports BradeZo.BradeZo.ViewModels

Namespace Views.Editor
Partial Public NotInheritable Class ImGuiEditorSession
    Implements UiInterop.IEditorSession, IDisposable
#Region "Animation"

    ''' <summary>
    ''' The moment shown while stopped. During playback AnimationTime writes each moment it reads
    ''' back here, so the field holds the last moment seen.
    ''' </summary>
    Private _time As Single
    Private _playing As Boolean
    ''' <summary>
    ''' The moment playback started from. The clock's elapsed seconds are added to it to get the
    ''' playing moment.
    ''' </summary>
    Private _playFrom As Single

    Private _frameTime As Single

    ''' <summary>
    ''' Reuses the cached pose when the scene instance and its revision match, and either the moment
    ''' is the same or the pose has no motion. A still pose looks the same at every moment.
    ''' Otherwise it builds a new pose and stamps it with the scene, revision and moment.
    ''' </summary>
    Private Function CurrentPose() As PoseState
        Dim scene = _viewModel.Scene
        Dim atTime = AnimationTime
        If _pose IsNot Nothing AndAlso ReferenceEquals(_poseScene, scene) AndAlso _poseRevision = scene.CurrentRevision Then
            If _poseTime = atTime OrElse Not _pose.Moving Then Return _pose
        End If
        Dim pose As New PoseState With {.Moving = AnimationPose.HasMotion(scene.RootNodes)}
        ' A still scene is posed from its live root nodes rather than a snapshot, so the pose then
        ' refers to the nodes the editor edits.
        pose.Roots = If(pose.Moving,
            AnimationPose.Apply(scene.GetSnapshot(), atTime),
            scene.RootNodes)
        pose.Parents = AnimationPose.ParentsOf(pose.Roots)
        ' ById is filled only from the keys of Parents, so a node that ParentsOf does not list is
        ' not indexed.
        For Each node In pose.Parents.Keys
            pose.ById(node.NodeId) = node
        Next
        _pose = pose
        _poseScene = scene
        _poseRevision = scene.CurrentRevision
        _poseTime = atTime
        Return pose
    End Function

    ''' <summary>
    ''' Cache stamps for CurrentPose. All four must match the current scene and moment for _pose to
    ''' be reused.
    ''' </summary>
    Private _pose As PoseState
    Private _poseScene As SceneViewModel
    Private _poseRevision As Guid
    Private _poseTime As Single

    ''' <summary>Whether the model in the scene is animated.</summary>
    Public ReadOnly Property HasMotion As Boolean
        Get
            ' Reading this may rebuild the cached pose.
            Return CurrentPose().Moving
        End Get
    End Property

    ''' <summary>
    ''' The model as it is posed at <see cref="AnimationTime"/>.
    ''' Does not change the model.
    ''' </summary>
    Public Function PosedSnapshot() As List(Of SceneNode)
        ' Not cached: each call takes a new snapshot, and the pose is applied only when the roots
        ' have motion.
        Dim scene = _viewModel.Scene
        If Not AnimationPose.HasMotion(scene.RootNodes) Then Return scene.GetSnapshot()
        Return AnimationPose.Apply(scene.GetSnapshot(), AnimationTime)
    End Function

    ''' <summary>The node whose timeline is being read: the scene's first root.</summary>
    Private Function TimelineNode() As SceneNode
        ' Nothing when the scene has no roots. Callers fall back to the default length or refuse
        ' the edit.
        Return _viewModel.Scene.RootNodes.FirstOrDefault()
    End Function

    Private Function TimelineLength() As Single
        Dim timeline = TimelineNode()
        Return If(timeline IsNot Nothing, timeline.TimelineLength, SceneNode.DefaultTimelineLength)
    End Function

    ''' <summary>The moment the viewport shows, in seconds.</summary>
    Public ReadOnly Property AnimationTime As Single
        Get
            ' During playback this getter has side effects. Example: length 2, started at 1.5, 1.7
            ' s elapsed gives 3.2. If looping, 3.2 − 2·floor(1.6) = 1.2. Otherwise playback stops,
            ' the clock resets, and the moment is held at 2.
            If Not _playing Then Return _time
            Dim length = TimelineLength()
            Dim timeline = TimelineNode()
            Dim moment = _playFrom + CSng(_playClock.Elapsed.TotalSeconds)
            If moment >= length Then
                If timeline IsNot Nothing AndAlso timeline.TimelineLoop Then
                    moment -= length * MathF.Floor(moment / length)
                Else
                    _playing = False
                    _playClock.Reset()
                    moment = length
                End If
            End If
            ' Storing the moment means that once playback stops, the viewport stays where it was
            ' last shown.
            _time = moment
            Return moment
        End Get
    End Property

    ''' <summary>Moves the viewport to a moment and stops the timeline.</summary>
    Public Sub SetAnimationTime(seconds As Single) Implements UiInterop.IEditorSession.SetAnimationTime
        EnsureOpen()
        ' Non-finite input is rejected before the clamp, so it is never stored as the moment.
        If Not Single.IsFinite(seconds) Then Throw New ArgumentOutOfRangeException(NameOf(seconds))
        _playing = False
        _playClock.Reset()
        ' The moment is kept within [0, length]. For example, −1 becomes 0, and 5 on a 2 s
        ' timeline becomes 2.
        _time = Math.Clamp(seconds, 0.0F, TimelineLength())
    End Sub

    ''' <summary>Whether the timeline is running.</summary>
    Public Sub SetPlaying(playing As Boolean) Implements UiInterop.IEditorSession.SetPlaying
        EnsureOpen()
        ' The moment is read before the comparison because reading it can end a finished,
        ' non-looping playback. A request to stop after running out then returns early, and a
        ' request to play restarts.
        Dim moment = AnimationTime
        If playing = _playing Then Return
        _playing = playing
        If playing Then
            ' Playback that is started at or past the end starts over from 0. For example, stopped
            ' at 2 on a 2 s timeline, it plays from 0.
            _playFrom = If(moment >= TimelineLength(), 0.0F, moment)
            _playClock.Restart()
        Else
            ' The running moment is frozen into _time so the viewport holds its place.
            _time = moment
            _playClock.Reset()
        End If
    End Sub

    ''' <summary>Sets the timeline's length, rate and whether it loops.</summary>
    Public Sub SetTimeline(length As Single, framesPerSecond As Integer, [loop] As Boolean) Implements UiInterop.IEditorSession.SetTimeline
        ' Every argument is checked before any edit is finished or the scene is touched, so bad
        ' input changes nothing.
        If Not Single.IsFinite(length) OrElse length < 0.01F OrElse length > 100000.0F Then
            Throw New ArgumentOutOfRangeException(
         NameOf(length), "The timeline must be between 0.01 and 100000 seconds long.")
        End If
        If framesPerSecond < 1 OrElse framesPerSecond > 240 Then
            Throw New ArgumentOutOfRangeException(
         NameOf(framesPerSecond), "Use 1 to 240 frames a second.")
        End If
        FinishOwnedEditAndRequireIdle()

        Dim node = TimelineNode()
        If node Is Nothing Then Throw New InvalidOperationException("There is no scene to time.")
        ' Length, rate and loop are stored on the first root node, the same node TimelineNode
        ' reads, in one edit.
        _viewModel.Scene.ApplyEdit(
         Sub()
             node.TimelineLength = length
             node.TimelineFps = framesPerSecond
             node.TimelineLoop = [loop]
         End Sub)
        ' A stopped moment past the new end is pulled back to it.
        If _time > length Then _time = length
    End Sub

    ''' <summary>
    ''' The selected object that keys are laid on; a suspended edit finishes first.
    ''' </summary>
    Private Function KeyableSelection() As SceneNode
        FinishOwnedEditAndRequireIdle()
        Dim selection = _viewModel.Scene.SelectedNode
        ' A root, an empty selection, or a kind that SupportedKind refuses all raise the same
        ' error.
        If selection Is Nothing OrElse _viewModel.Scene.IsRoot(selection) OrElse Not SupportedKind(selection) Then
            Throw New InvalidOperationException("Select an object to key.")
        End If
        Return selection
    End Function

    ''' <summary>Sets the object's key on every channel, at this moment.</summary>
    Public Sub SetKey() Implements UiInterop.IEditorSession.SetKey
        Dim node = KeyableSelection()
        Dim time = AnimationTime
        ' Measured from the pose the bones are being shown in.
        Dim shown = CurrentPose().Find(node.NodeId)
        ' Falls back to the node itself when the pose has no entry for it.
        Dim current = If(shown, node)
        Dim position = current.Transform.Position
        Dim rotation = current.Transform.RotationEulerDegrees
        Dim scale = current.Transform.Scale
        ' What a pose carries is not keyed, so it is shed before the value is laid.
        position -= current.Carried
        ' For a node a clip drives, position and rotation are taken from the node's own keys at
        ' this moment, or from its rest transform when it has none. This replaces the shown
        ' values. Scale still comes from the shown pose.
        If DrivenByClip(node) Then
            position = If(node.Animation.HasKeys(AnimationChannel.Position), node.Animation.Evaluate(AnimationChannel.Position, time, node.Transform.Position), node.Transform.Position)
            rotation = If(node.Animation.HasKeys(AnimationChannel.Rotation), node.Animation.EvaluateTurn(time, node.Transform.RotationEulerDegrees), node.Transform.RotationEulerDegrees)
        End If
        Dim parent = _viewModel.Scene.GetParent(node)
        ' Position is left out only for a bone whose parent is also a bone. Root bones and every
        ' other kind key position.
        Dim includePosition = node.Kind <> SceneNode.SceneNodeKind.Bone OrElse
                              parent Is Nothing OrElse
                              Not parent.Kind = SceneNode.SceneNodeKind.Bone
        _viewModel.Scene.ApplyEdit(
      Sub()
          _viewModel.Scene.SetKey(node, time, position, rotation, scale, includePosition)
      End Sub)
        ' The moment is shown with up to three decimals, for example 1.25 as "1.25 s".
        _viewModel.StatusText = $"Keyed '{node.Name}' at {time:0.###} s."
    End Sub

    ''' <summary>
    ''' Keys the selected bone and the bones below it back to the clip at this moment.
    ''' </summary>
    Public Sub KeyClipPose() Implements UiInterop.IEditorSession.KeyClipPose
        Dim root = KeyableSelection()
        If Not DrivenByClip(root) Then Throw New InvalidOperationException("No clip plays on this bone.")
        Dim time = AnimationTime
        Dim changeCount As Integer = 0
        _viewModel.Scene.ApplyEdit(
         Sub()
             ' changeCount is filled in by KeyRestTurn. A count of zero gives the message that the
             ' bones already follow the clip. The animation is revised in the same edit.
             AnimationPose.KeyRestTurn(root, time, changeCount)
             _viewModel.Scene.ReviseAnimation()
         End Sub)
        _viewModel.StatusText = If(changeCount = 0,
         $"'{root.Name}' and the bones below it have no keys: they already follow the clip.",
         $"Keyed {changeCount} bone(s) back to the clip at {time:0.###} s.")
    End Sub

    ''' <summary>Deletes the selection's key at this moment.</summary>
    Public Sub DeleteKey() Implements UiInterop.IEditorSession.DeleteKey
        Dim node = KeyableSelection()
        Dim time = AnimationTime
        ' Any key within SameTime of the moment counts as a key at this moment.
        If Not node.Animation.KeyTimes().Any(Function(keyTime) Math.Abs(keyTime - time) <= NodeAnimation.SameTime) Then
            Throw New InvalidOperationException("There is no key at this time.")
        End If
        _viewModel.Scene.ApplyEdit(Sub() _viewModel.Scene.DeleteKey(node, time))
    End Sub

    ''' <summary>Deletes every key from the selection's object.</summary>
    Public Sub ClearKeys() Implements UiInterop.IEditorSession.ClearKeys
        Dim node = KeyableSelection()
        _viewModel.Scene.ApplyEdit(Sub() _viewModel.Scene.ClearKeys(node))
    End Sub

    ''' <summary>
    ''' If <paramref name="node"/> has keys, lays a key on each channel it
    ''' animates, at the current moment but keeping the easing it carried there.
    ''' </summary>
    Private Sub AutoKey(node As SceneNode)
        ' A node with no keys is left alone, so edits do not start animating unkeyed objects. Each
        ' channel that already has keys gets a key at this moment, with the value the transform
        ' now holds. Scale is skipped for bones, because a bone's scale goes into its length.
        Dim animation = node.Animation
        If animation.IsEmpty Then Return
        Dim moment = AnimationTime
        If animation.HasKeys(AnimationChannel.Position) Then animation = Keyed(animation, AnimationChannel.Position, moment, node.Transform.Position)
        If animation.HasKeys(AnimationChannel.Rotation) Then animation = Keyed(animation, AnimationChannel.Rotation, moment, node.Transform.RotationEulerDegrees)
        If animation.HasKeys(AnimationChannel.Scale) AndAlso node.Kind <> SceneNode.SceneNodeKind.Bone Then animation = Keyed(animation, AnimationChannel.Scale, moment, node.Transform.Scale)
        node.Animation = animation
    End Sub

#End Region

#Region "Posing"

    ''' <summary>
    ''' When set, Posing treats every node as being posed.
    ''' </summary>
    Private _poseMode As Boolean
    ''' <summary>How many seconds before a dragged turn its lead-in key is laid.</summary>
    Friend Const TurnLead As Single = 0.3F

    ''' <summary>Whether the bones are being posed.</summary>
    Public ReadOnly Property PoseMode As Boolean
        Get
            Return _poseMode
        End Get
    End Property

    Public Sub SetPoseMode(posing As Boolean) Implements UiInterop.IEditorSession.SetPoseMode
        ' Scales are settled only when entering pose mode, so bones enter it unscaled. Leaving
        ' pose mode leaves scales as they are.
        EnsureOpen()
        ' A scaled bone is given its scale as its length before it is posed.
        If posing Then SettleBoneScales()
        _poseMode = posing
    End Sub

    ''' <summary>Gives an off-axis scaled bone its scale as its length — a bone is not scaled.</summary>
    Private Sub Lengthen(node As SceneNode, scale As Vector3)
        ' The factor is the absolute scale component farthest from one. For scale (1, 2.5, −0.5):
        ' 2.5 is 1.5 from one and wins, and 0.5 is only 0.5 from one. The factor is therefore 2.5,
        ' and a _editBoneLength of 2 becomes 5, clamped to [0.0001, 1000000].
        Dim factor As Single = 1.0F
        For Each component In {scale.X, scale.Y, scale.Z}
            If MathF.Abs(MathF.Abs(component) - 1.0F) > MathF.Abs(factor - 1.0F) Then factor = MathF.Abs(component)
        Next
        Dim wasLength = node.BoneLength
        Dim length = Math.Clamp(_editBoneLength * factor, 0.0001F, 1000000.0F)
        If length <> wasLength Then
            For Each child In node.Children
                ' Only child bones sitting at the old tip (0, wasLength, 0) move to the new tip.
                ' The tolerance is 0.0001·max(1, wasLength), so 0.0005 for a bone of length 5.
                ' Children placed elsewhere are left where they are.
                If child.Kind = SceneNode.SceneNodeKind.Bone AndAlso Vector3.Distance(child.Transform.Position, New Vector3(0, wasLength, 0)) <= 0.0001F * MathF.Max(1.0F, wasLength) Then
                    child.Transform.Position = New Vector3(0, length, 0)
                End If
            Next
            node.BoneLength = length
        End If
    End Sub

    ''' <summary>Gives every scaled bone its scale as its length: a bone is not stretched.</summary>
    Private Sub SettleBoneScales()
        ' Bones are gathered before any edit. With no scaled bones the method returns without
        ' finishing an edit or changing the status.
        Dim bones As New List(Of SceneNode)()
        Dim visit As Action(Of IEnumerable(Of SceneNode)) = Nothing
        visit = Sub(nodes)
                    For Each node In nodes
                        If node.Kind = SceneNode.SceneNodeKind.Bone AndAlso Not IsNearlyIdentity(node.Transform.Scale) Then bones.Add(node)
                        visit(node.Children)
                    Next
                End Sub
        visit(_viewModel.Scene.RootNodes)
        If bones.Count = 0 Then Return
        FinishOwnedEditAndRequireIdle()
        _viewModel.Scene.ApplyEdit(
        Sub()
            For Each node In bones
                ' Lengthen scales from _editBoneLength, so it is set to each bone's own length
                ' before that bone is handled.
                _editBoneLength = node.BoneLength
                Lengthen(node, node.Transform.Scale)
                ' Once the scale has gone into the length, the bone's scale is reset to one.
                node.Transform.Scale = New Vector3(1, 1, 1)
            Next
        End Sub)
        _viewModel.StatusText = $"{bones.Count} scaled bone(s) were given their scale as length: bones are not scaled."
    End Sub

    ''' <summary>Whether a scale is one on every axis, within 0.0001.</summary>
    Private Shared Function IsNearlyIdentity(scale As Vector3) As Boolean
        Return MathF.Abs(scale.X - 1.0F) <= 0.0001F AndAlso MathF.Abs(scale.Y - 1.0F) <= 0.0001F AndAlso MathF.Abs(scale.Z - 1.0F) <= 0.0001F
    End Function

    ''' <summary>
    ''' Sets one channel of one node.
    ''' </summary>
    Private Sub Place(node As SceneNode, channel As AnimationChannel, value As Vector3)
        ' A carried model is placed as the whole matrix it composes to, so its
        ' pivot and shear are kept.
        Dim shown = CurrentPose().Find(node.NodeId)
        ' A mesh carried by the pose is rebuilt from its shown pivot, shear and transform with the
        ' one channel replaced, then placed as a whole matrix. If that fails, the reason goes to
        ' the status text.
        If shown IsNot Nothing AndAlso shown.Carried <> Vector3.Zero AndAlso
          node.Kind = SceneNode.SceneNodeKind.Mesh Then
            Dim keepPivot As New TransformComponent With {
                .Pivot = shown.Transform.Pivot, .Shear = shown.Transform.Shear,
                .Position = shown.Transform.Position,
                .RotationEulerDegrees = shown.Transform.RotationEulerDegrees,
                .Scale = shown.Transform.Scale}
            Select Case channel
                Case AnimationChannel.Position
                    keepPivot.Position = value
                Case AnimationChannel.Rotation
                    keepPivot.RotationEulerDegrees = value
                Case Else
                    keepPivot.Scale = value
            End Select
            Dim pivotDiagnostic As String = Nothing
            If Not PlaceShown(node, shown, keepPivot.ToMatrix(), pivotDiagnostic) Then _viewModel.StatusText = pivotDiagnostic
            Return
        End If
        ' A dolly is moved by the gap between the new value and where it stands at this moment.
        ' For example, a dolly at (1,0,0) given (1,2,0) moves by (0,2,0).
        If node.Dolly IsNot Nothing AndAlso channel = AnimationChannel.Position Then
            node.Dolly = node.Dolly.Moved(value - node.Dolly.PositionAt(AnimationTime))
        ElseIf node.Kind = SceneNode.SceneNodeKind.Bone AndAlso channel = AnimationChannel.Scale Then
            ' A bone is not scaled: its length is its scale off its own axis.
            Lengthen(node, value)
        ElseIf node.Kind = SceneNode.SceneNodeKind.Bone AndAlso Posing(node) Then
            If channel = AnimationChannel.Position Then
                PoseBone(node, value, Nothing)
            Else
                PoseBone(node, Nothing, value)
            End If
        ElseIf node.Kind = SceneNode.SceneNodeKind.Bone AndAlso channel = AnimationChannel.Position Then
            ' MoveJoint is tried first. Only when it returns False does the position go to the
            ' rest transform.
            If Not MoveJoint(node, value) Then MoveRest(node, value, Nothing)
        ElseIf node.Kind = SceneNode.SceneNodeKind.Bone Then
            MoveRest(node, Nothing, value)
        Else
            Select Case channel
                Case AnimationChannel.Position : node.Transform.Position = value
                Case AnimationChannel.Rotation : node.Transform.RotationEulerDegrees = value
                Case Else : node.Transform.Scale = value
            End Select
            ' In pose mode an IK target is keyed where it is placed.
            If _poseMode AndAlso channel = AnimationChannel.Position AndAlso IsIkTarget(node) Then
                node.Animation = Keyed(node.Animation, AnimationChannel.Position, AnimationTime, value)
            End If
            ' Runs after the IK key, so an IK target's position is keyed again at the same moment
            ' with the same value.
            AutoKey(node)
        End If
    End Sub

    ''' <summary>The local a node takes once its carry is shed.</summary>
    Private Shared Function Uncarried(shown As SceneNode, local As Matrix4x4) As Matrix4x4
        ' With System.Numerics row vectors, the translation is applied after the local matrix, so
        ' the carry is subtracted from its translation. For example, a translation of (3,0,0) with
        ' a carry of (1,0,0) gives (2,0,0).
        If shown Is Nothing OrElse shown.Carried = Vector3.Zero Then Return local
        Return local * Matrix4x4.CreateTranslation(-shown.Carried)
    End Function

    ''' <summary>Sets the transform of <paramref name="node"/> to <paramref name="local"/> as the viewport shows it.</summary>
    Private Function PlaceShown(node As SceneNode, shown As SceneNode, local As Matrix4x4, ByRef diagnostic As String) As Boolean
        Dim placed = Uncarried(shown, local)
        ' No carry, a kind other than mesh, or a dolly: the matrix is placed directly with no turn
        ' keys.
        If shown Is Nothing OrElse shown.Carried = Vector3.Zero OrElse Not node.Kind = SceneNode.SceneNodeKind.Mesh OrElse node.Dolly IsNot Nothing Then
            Return PlaceMatrix(node, placed, diagnostic)
        End If
        ' The turn read back from the matrix is unwound against the one shown, so
        ' the model does not turn the long way round.
        Dim riding As New TransformComponent With {.Pivot = node.Transform.Pivot}
        If Not riding.TrySetMatrix(placed, diagnostic, True) Then Return False
        Dim fromRotation = shown.Transform.RotationEulerDegrees
        ' When the matrix gives the same turn as the one shown, no keys are laid.
        If Not TurnedFrom(riding.RotationEulerDegrees, fromRotation) Then Return PlaceMatrix(node, placed, diagnostic)
        ' Each axis is unwound to the nearest way round. For example, read 350 against a shown 10
        ' gives a delta of −20, so the target is −10 rather than 350.
        Dim delta = New Vector3(
         Unwound(riding.RotationEulerDegrees.X - fromRotation.X),
         Unwound(riding.RotationEulerDegrees.Y - fromRotation.Y),
         Unwound(riding.RotationEulerDegrees.Z - fromRotation.Z))
        Dim toRotation = fromRotation + delta
        Dim [end] = AnimationTime
        Dim animation = node.Animation
        Dim start = MathF.Max(0.0F, [end] - TurnLead)
        ' A lead-in key is laid TurnLead seconds earlier only when there is no rotation key
        ' exactly at this moment and the lead-in falls more than SameTime before it. At moment 0
        ' the start is 0, so no lead-in is laid.
        If Not animation.Keys(AnimationChannel.Rotation).Any(Function(key) key.Time = [end]) AndAlso
           start < [end] - NodeAnimation.SameTime Then
            ' The lead-in holds the turn as it was a moment before.
            Dim before = If(animation.HasKeys(AnimationChannel.Rotation),
             animation.Evaluate(AnimationChannel.Rotation, start, node.Transform.RotationEulerDegrees),
             node.Transform.RotationEulerDegrees)
            node.Animation = Keyed(animation, AnimationChannel.Rotation, start, before)
        End If
        ' The rotation is keyed before PlaceMatrix so that AutoKey there sees the rotation channel
        ' as keyed.
        node.Animation = Keyed(node.Animation, AnimationChannel.Rotation, [end], toRotation)
        If Not PlaceMatrix(node, placed, diagnostic) Then Return False
        ' PlaceMatrix writes and auto-keys the angles read back from the matrix. These lines put
        ' back the unwound angles so they win over the read-back ones.
        node.Transform.RotationEulerDegrees = toRotation
        node.Animation = Keyed(node.Animation, AnimationChannel.Rotation, [end], toRotation)
        Return True
    End Function

    ''' <summary>
    ''' Compares the 3×3 parts of Turn for both angle sets. Different Euler triples that give the
    ''' same turn count as unturned.
    ''' </summary>
    Private Shared Function TurnedFrom(rotation As Vector3, fromRotation As Vector3) As Boolean
        Dim d = Turn(rotation) - Turn(fromRotation)
        Return {d.M11, d.M12, d.M13, d.M21, d.M22, d.M23, d.M31, d.M32, d.M33}.Any(Function(n) MathF.Abs(n) > 0.0001F)
    End Function

    ''' <summary>
    ''' Mod keeps the sign of the dividend, so results land in [−180, 180]. For example, 350 gives
    ''' −10, −190 gives 170, and 540 gives 180.
    ''' </summary>
    Private Shared Function Unwound(degrees As Single) As Single
        Dim value = degrees Mod 360.0F
        If value > 180.0F Then value -= 360.0F
        If value < -180.0F Then value += 360.0F
        Return value
    End Function

    ''' <summary>Sets the object's transform to <paramref name="local"/> as the hierarchy shows it.</summary>
    Private Function PlaceMatrix(node As SceneNode, local As Matrix4x4, ByRef diagnostic As String) As Boolean
        If node.Dolly IsNot Nothing Then
            ' Rotation and scale come from the matrix. The translation is compared with what the
            ' dolly's own position would give with that rotation, scale and pivot. Only the
            ' remainder moves the dolly.
            Dim onCourse As New TransformComponent With {.Pivot = node.Transform.Pivot}
            If Not onCourse.TrySetMatrix(local, diagnostic, False) Then Return False
            ' What the dolly's own position does not account for moves the dolly.
            Dim asRead As New TransformComponent With {
                .Pivot = node.Transform.Pivot,
                .Position = node.Dolly.PositionAt(AnimationTime),
                .RotationEulerDegrees = onCourse.RotationEulerDegrees, .Scale = onCourse.Scale}
            Dim track = local.Translation - asRead.ToMatrix().Translation
            If track.LengthSquared() > 0 Then node.Dolly = node.Dolly.Moved(track)
            node.Transform.RotationEulerDegrees = onCourse.RotationEulerDegrees
            node.Transform.Scale = onCourse.Scale
            AutoKey(node)
        ElseIf node.Kind <> SceneNode.SceneNodeKind.Bone Then
            ' On failure the transform is not keyed and the diagnostic goes back to the caller.
            If Not node.Transform.TrySetMatrix(local, diagnostic, True) Then Return False
            ' An IK target is keyed at the value read back.
            If _poseMode AndAlso IsIkTarget(node) Then
                node.Animation = Keyed(node.Animation, AnimationChannel.Position, AnimationTime, node.Transform.Position)
            End If
            AutoKey(node)
        Else
            ' The scale change is passed to Lengthen as a ratio to the bone's current scale. For
            ' example, current Y 1 and read Y 2 give a factor of 2.
            Dim asRead As New TransformComponent With {.Pivot = node.Transform.Pivot}
            If Not asRead.TrySetMatrix(local, diagnostic, False) Then Return False
            ' A bone's scale becomes its length.
            If Vector3.Distance(asRead.Scale, node.Transform.Scale) > 0.0001F Then Lengthen(node, asRead.Scale / node.Transform.Scale)
            ' Position and rotation then take the same route Place uses for bones: PoseBone when
            ' posing, otherwise MoveJoint and, if that declines, MoveRest.
            If Posing(node) Then
                PoseBone(node, asRead.Position, asRead.RotationEulerDegrees)
            ElseIf Not MoveJoint(node, asRead.Position) Then
                MoveRest(node, asRead.Position, asRead.RotationEulerDegrees)
            End If
        End If
        Return True
    End Function

    ''' <summary>Whether <paramref name="node"/> is being posed.</summary>
    Private Function Posing(node As SceneNode) As Boolean
        ' Outside pose mode, a bone counts as posed when any bone anywhere in the scene has a
        ' pose, not just this one. The search stops descending once one is found.
        If _poseMode Then Return True
        If node.Kind <> SceneNode.SceneNodeKind.Bone Then Return False
        Dim found As Boolean = False
        Dim visit As Action(Of SceneNode) = Nothing
        visit = Sub(candidate)
                    If Not found AndAlso candidate.Kind = SceneNode.SceneNodeKind.Bone Then
                        found = AnimationPose.HasPose(candidate)
                    End If
                    For Each child In candidate.Children
                        If Not found Then visit(child)
                    Next
                End Sub
        For Each root In _viewModel.Scene.RootNodes
            visit(root)
        Next
        Return found
    End Function

#End Region

#Region "Session state"

    Public Const ProjectAssetFolderName As String = "Assets"
    Private _framing As BoundingBox
    ''' <summary>
    ''' Source of the scene being edited and of the status text that keying and posing report to.
    ''' </summary>
    Private ReadOnly _viewModel As MainViewModelMinimal
    Private _scene As SceneViewModel
    Private _node As SceneNode
    Private _disposed As Boolean
    Private _frameCache As UiInterop.EditorFrame
    Private _frameScene As SceneViewModel
    Private _frameNode As SceneNode
    Private _frameFilter As String
    Private _traceScene As CompiledScene
    Private _traceIdentity As Object
    Private _traceRevision As Guid
    Private _traceTime As Single
    Private Shared _fonts As String()
    Private _slice As SliceResult
    Private _sliceSettings As SliceSettings

#End Region

End Class
End Namespace
