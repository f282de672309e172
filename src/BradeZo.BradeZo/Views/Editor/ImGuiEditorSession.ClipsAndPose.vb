Imports System.Numerics
Imports BradeZo.BradeZo.Core.Scene.SceneGraph
Imports BradeZo.BradeZo.Utils.Math
Imports BradeZo.UiInterop

Namespace Views.Editor

    Partial Public NotInheritable Class ImGuiEditorSession
        Implements IEditorSession, IDisposable

        ' Pose a bone by dragging it on screen: the rotation lands on the joint itself and the
        ' position on the joint ABOVE it, which turns to carry the joint along. A bone with an
        ' IK target has its target moved instead.
        Private Sub PoseBone(node As SceneNode, position As Vector3?, rotation As Vector3?)

            Dim time = AnimationTime
            Dim clip = DrivenByClip(node)

            If rotation.HasValue Then node.Animation = Keyed(node.Animation, AnimationChannel.Rotation, time, If(clip, ClipKeyTurn(node, rotation.Value), rotation.Value))

            If position.HasValue Then

                Dim pose = CurrentPose()
                Dim self = pose.Find(node.NodeId)
                Dim parent As SceneNode = Nothing

                ' Keyed on the node itself unless the posed node has a bone parent.
                If self Is Nothing OrElse Not pose.Parents.TryGetValue(self, parent) OrElse parent Is Nothing OrElse parent.Kind <> SceneNode.SceneNodeKind.Bone Then

                    ' NOT a bone on a bone: the position is keyed on the node itself
                    Dim own = If(self IsNot Nothing, self.Animation, node.Animation)
                    Dim current = If(own.HasKeys(AnimationChannel.Position), own.Evaluate(AnimationChannel.Position, time, node.Transform.Position), node.Transform.Position)
                    ' A clip-driven node's drag is an offset from where the pose shows it, added
                    ' to what its own keys give: shown at (1,0,0), dragged to (1.5,0,0), keys
                    ' giving (2,0,0) → key (2.5,0,0).
                    Dim wanted = If(Not clip OrElse self Is Nothing, position.Value, position.Value - self.Transform.Position + current)
                    node.Animation = Keyed(node.Animation, AnimationChannel.Position, time, wanted)

                Else

                    Dim local = position.Value - self.Transform.Position

                    ' Drags shorter than 0.0001 units leave the bone as it is.
                    If Not (local.LengthSquared() < 0.00000001F) Then

                        Dim frame = pose.World(parent)
                        Dim inFrame = Vector3.TransformNormal(local, frame)

                        ' A target counts only if the pose holds it; the key goes on the scene's
                        ' node.
                        Dim target = If(node.IkTarget = Guid.Empty, Nothing, pose.Find(node.IkTarget))
                        Dim goal = If(target Is Nothing, Nothing, Find(_viewModel.Scene.RootNodes, node.IkTarget))

                        If goal IsNot Nothing Then

                            Dim carrier As SceneNode = Nothing
                            pose.Parents.TryGetValue(target, carrier)
                            Dim toGoal As Matrix4x4

                            If Matrix4x4.Invert(If(carrier Is Nothing, Matrix4x4.Identity, pose.World(carrier)), toGoal) Then

                                ' The offset is taken into the space of the target's parent, so
                                ' the key lands in the target's own position channel.
                                Dim destination = target.Transform.Position + Vector3.TransformNormal(inFrame, toGoal)
                                goal.Animation = Keyed(goal.Animation, AnimationChannel.Position, time, destination)
                                _viewModel.StatusText = $"'{node.Name}' is placed by IK: its target was moved instead."
                                Return

                            End If

                        Else

                            If InIkChain(self, pose) Then
                                _viewModel.StatusText = $"'{node.Name}' is placed by IK: move its chain's target to move it, or turn the bones above it."
                                Return
                            End If

                            ' Tolerance is 0.001 of the bone length, at least 0.001: length 5
                            ' allows 0.005.
                            Dim atTip = Vector3.Distance(self.Transform.Position, New Vector3(0, parent.BoneLength, 0)) <= 0.001F * MathF.Max(1, parent.BoneLength)
                            Dim sceneParent = Find(_viewModel.Scene.RootNodes, parent.NodeId)

                            If Not atTip OrElse sceneParent Is Nothing Then
                                _viewModel.StatusText = $"'{node.Name}' stays where it is on '{parent.Name}': turn it, or move the bones above it."
                                Return
                            End If

                            ' the turn of the parent about its own origin that carries the joint
                            ' along with the drag
                            Dim origin = frame.Translation
                            Dim tip = Vector3.Transform(Vector3.Zero, self.Transform.ToMatrix() * frame)
                            ' Swings the line from the parent's origin to the joint onto the line
                            ' through the dragged point; the bone length is kept, so the joint
                            ' lands on that line rather than on the point.
                            Dim swing = Between(Vector3.Normalize(tip - origin), Vector3.Normalize(tip + inFrame - origin))
                            ' System.Numerics multiplies row vectors left to right: the parent's
                            ' world applies first, then its origin shifts to zero, turns by the
                            ' swing, and shifts back.
                            Dim world = frame * Matrix4x4.CreateTranslation(-origin) * Matrix4x4.CreateFromQuaternion(swing) * Matrix4x4.CreateTranslation(origin)

                            Dim grandparent As SceneNode = Nothing
                            pose.Parents.TryGetValue(parent, grandparent)
                            Dim inverseGrandparentWorld As Matrix4x4

                            ' Multiplying by the grandparent's inverse world turns the swung world
                            ' matrix into the parent's local one; if it can't be inverted, nothing
                            ' is keyed.
                            If Matrix4x4.Invert(If(grandparent Is Nothing, Matrix4x4.Identity, pose.World(grandparent)), inverseGrandparentWorld) Then

                                ' The pivot is copied so the matrix is split around the parent's
                                ' own pivot.
                                Dim turned As New TransformComponent With {.Pivot = parent.Transform.Pivot}
                                Dim problem As String = Nothing

                                If turned.TrySetMatrix(world * inverseGrandparentWorld, problem, False) Then
                                    ' The key goes on the scene's node, not the pose's copy, and
                                    ' is converted when a clip drives that bone.
                                    Dim clipTurn = If(DrivenByClip(sceneParent), ClipKeyTurn(sceneParent, turned.RotationEulerDegrees), turned.RotationEulerDegrees)
                                    sceneParent.Animation = Keyed(sceneParent.Animation, AnimationChannel.Rotation, time, clipTurn)
                                End If

                            End If

                        End If

                    End If

                End If

            End If

        End Sub

        ' the editor's roster of one character's clips, in the kit's shape
        Private Shared Function ClipsOf(node As SceneNode) As EditorClip()

            If node Is Nothing OrElse node.Kind <> SceneNode.SceneNodeKind.Mesh OrElse node.MeshClips.Length = 0 Then Return Array.Empty(Of EditorClip)()
            Dim loader As New ClipLoadContext With {.Asset = MeshAsset.TryLoad(node.MeshSource)}
            Return node.MeshClips.Select(AddressOf loader.BuildEditorClip).ToArray()

        End Function

        ' the timeline of one character, in the kit's shape - every strip with its clip and its place
        Private Shared Function StripsOf(node As SceneNode) As EditorStrip()

            If node Is Nothing OrElse node.Kind <> SceneNode.SceneNodeKind.Mesh Then Return Array.Empty(Of EditorStrip)()
            Return node.MeshStrips.Select(Function(strip) New EditorStrip(strip.Clip, strip.Start, strip.Length, strip.Trim, strip.Speed, strip.Repeats, strip.InPlace)).ToArray()

        End Function

        ' the cast list the picker shows - a mesh in the scene with clips, in tree order
        Private Function Characters() As EditorCharacter()

            Dim found As New CharacterCollector(Nothing) With {.Listed = New List(Of EditorCharacter)()}
            ' Meshes under meshes are listed too, each before its children.
            found.VisitChild = AddressOf found.CollectCharacters

            For Each root In _viewModel.Scene.RootNodes
                found.VisitChild(root)
            Next

            Return found.Listed.ToArray()

        End Function

        ' One mesh's clips and timeline are reached only from ITS node: the owner must be selected.
        Private Function SelectedCharacter() As SceneNode

            Dim node = CurrentNode()
            If node.Kind <> SceneNode.SceneNodeKind.Mesh Then Throw New InvalidOperationException("Select an imported mesh.")
            Return node

        End Function

        ' a clip's name - length is checked here
        Public Sub RenameClip(clip As Integer, name As String) Implements IEditorSession.RenameClip

            Dim node = SelectedCharacter()
            If clip < 0 OrElse clip >= node.MeshClips.Length Then Throw New ArgumentOutOfRangeException(NameOf(clip), "The mesh has no such clip.")
            If String.IsNullOrWhiteSpace(name) OrElse name.Length > 200 Then Throw New ArgumentException("A clip's name is 1 to 200 characters.", NameOf(name))
            ' A new array is assigned so MeshClips is replaced, not edited in place.
            Dim clips = node.MeshClips.ToArray()
            clips(clip) = New AnimationClip(name, clips(clip).Source)
            node.MeshClips = clips

        End Sub

        ' removing a clip drops the strips that play it and renumbers the strips of the clips after it
        Public Sub RemoveClip(clip As Integer) Implements IEditorSession.RemoveClip

            Dim node = SelectedCharacter()
            If clip < 0 OrElse clip >= node.MeshClips.Length Then Throw New ArgumentOutOfRangeException(NameOf(clip), "The mesh has no such clip.")
            ' Strips are renumbered against the old clip numbers: removing clip 1 of three drops
            ' its strips and makes clip 2's strips play clip 1.
            node.MeshStrips = node.MeshStrips.Where(Function(s) s.Clip <> clip).Select(Function(s) If(s.Clip > clip, New ClipStrip(s.Clip - 1, s.Start, s.Length, s.Trim, s.Speed, s.Repeats, s.InPlace), s)).ToArray()
            node.MeshClips = node.MeshClips.Where(Function(c, i) i <> clip).ToArray()

        End Sub

        ' lay a clip down on the timeline at a start, at the whole of its length - and
        ' grow the timeline to cover it
        Public Sub AddStrip(clip As Integer, start As Single) Implements IEditorSession.AddStrip

            Dim node = SelectedCharacter()
            If clip < 0 OrElse clip >= node.MeshClips.Length Then Throw New ArgumentOutOfRangeException(NameOf(clip), "The mesh has no such clip.")
            Dim player = ClipPlayer.Load(MeshAsset.Load(node.MeshSource), node.MeshClips(clip).Source)
            ' Start is clamped to 0 and length to at least 0.01 so a zero-length clip still gets a
            ' strip; trim 0, speed 1, no repeat, not in place.
            Dim strip As New ClipStrip(clip, Math.Max(0F, start), MathF.Max(player.Duration, 0.01F), 0, 1, False, False)
            Dim problem = strip.ValidationError()
            If problem IsNot Nothing Then Throw New ArgumentOutOfRangeException(NameOf(start), problem)
            node.MeshStrips = node.MeshStrips.Append(strip).ToArray()
            Dim timeline = TimelineNode()
            ' The timeline only grows, and to at most 3600; a strip may end past that.
            If timeline IsNot Nothing AndAlso strip.End > timeline.TimelineLength Then timeline.TimelineLength = MathF.Min(strip.End, 3600)

        End Sub

        ' re-set a strip's clip, start, extent, speed and count - its number holds
        Public Sub SetStrip(strip As Integer, value As EditorStrip) Implements IEditorSession.SetStrip

            Dim node = SelectedCharacter()
            If strip < 0 OrElse strip >= node.MeshStrips.Length Then Throw New ArgumentOutOfRangeException(NameOf(strip), "The mesh has no such strip.")
            If value Is Nothing OrElse value.Clip < 0 OrElse value.Clip >= node.MeshClips.Length Then Throw New ArgumentOutOfRangeException(NameOf(value), "A strip plays one of the mesh's clips.")
            Dim edited As New ClipStrip(value.Clip, value.Start, value.Length, value.Trim, value.Speed, value.Repeats, value.InPlace)
            Dim problem = edited.ValidationError()
            If problem IsNot Nothing Then Throw New ArgumentOutOfRangeException(NameOf(value), problem)
            Dim strips = node.MeshStrips.ToArray()
            strips(strip) = edited
            node.MeshStrips = strips

        End Sub

        ' strike one strip out - the strips after it move down one
        Public Sub RemoveStrip(strip As Integer) Implements IEditorSession.RemoveStrip

            Dim node = SelectedCharacter()
            If strip < 0 OrElse strip >= node.MeshStrips.Length Then Throw New ArgumentOutOfRangeException(NameOf(strip), "The mesh has no such strip.")
            node.MeshStrips = node.MeshStrips.Where(Function(s, i) i <> strip).ToArray()

        End Sub

#Region "The pose - a bone's place belongs to the clip that performs it"

        ' whether a clip steers this bone - such a bone is posed by key
        Private Function DrivenByClip(node As SceneNode) As Boolean

            If node.Kind <> SceneNode.SceneNodeKind.Bone Then Return False
            Dim steered = False
            Dim visit As Action(Of SceneNode)
            visit = Sub(candidate)

                        ' Only the node itself counts, with no IK target, and only where a channel
                        ' CanMove.
                        If candidate Is node AndAlso Not candidate.IkTarget <> Guid.Empty AndAlso (CanMove(candidate, AnimationChannel.Position) OrElse CanMove(candidate, AnimationChannel.Rotation)) Then steered = True

                        For Each child In candidate.Children
                            visit(child)
                        Next

                    End Sub

            For Each root In _viewModel.Scene.RootNodes
                visit(root)
            Next

            Return steered

        End Function

        ' whether a clip moves this bone on the channel - a mesh whose strips play lists it among
        ' its joints; a clip places and turns a joint but never scales it
        Private Function CanMove(node As SceneNode, channel As AnimationChannel) As Boolean

            If channel = AnimationChannel.Scale Then Return False
            Dim scan As New BoneDriveScan(Nothing) With {.Target = node}
            scan.VisitChild = AddressOf scan.SearchJoint

            For Each root In _viewModel.Scene.RootNodes
                scan.VisitChild(root)
            Next

            Return scan.Found

        End Function

        ' the turn to key on a clip-driven bone so that it shows the wanted turn at the playhead
        Private Function ClipKeyTurn(node As SceneNode, wanted As Vector3) As Vector3

            Dim now = CurrentPose().Find(node.NodeId)
            If now Is Nothing Then Return wanted
            Dim shown = Turn(node.Transform.RotationEulerDegrees)
            Dim play = now.Animation
            Dim playing = Turn(If(play.HasKeys(AnimationChannel.Rotation), play.EvaluateTurn(AnimationTime, node.Transform.RotationEulerDegrees), node.Transform.RotationEulerDegrees))
            Dim seen = shown * Matrix4x4.Transpose(playing) * Turn(now.Transform.RotationEulerDegrees)
            ' Transpose is taken as the inverse of these turn matrices: the key is the wanted turn
            ' with the part that clip playback adds on top of the keys removed, so the playhead
            ' shows the wanted turn.
            Return Degrees(Turn(wanted) * Matrix4x4.Transpose(seen) * shown, wanted)

        End Function

        ' whether BONE lies in the chain of a bone with an IK target - counting IkChain bones
        ' (1 to 16) up from the bone that carries the target
        Private Shared Function InIkChain(bone As SceneNode, pose As PoseState) As Boolean

            For Each node In pose.Parents.Keys

                If node.Kind <> SceneNode.SceneNodeKind.Bone OrElse node.IkTarget = Guid.Empty OrElse pose.Find(node.IkTarget) Is Nothing Then Continue For

                Dim rung = node

                ' The chain counts the bone carrying the target as 1: IkChain 2 covers it and its
                ' parent bone; a non-bone parent ends the climb early.
                For climbed = 1 To Math.Clamp(node.IkChain, 1, AnimationPose.MaxIkChain)

                    If rung Is bone Then Return True
                    Dim above As SceneNode = Nothing
                    If Not pose.Parents.TryGetValue(rung, above) OrElse above Is Nothing OrElse above.Kind <> SceneNode.SceneNodeKind.Bone Then Exit For
                    rung = above

                Next

            Next

            Return False

        End Function

        ' the turn that swings A's direction onto B's - half a turn about a perpendicular axis
        ' when they stand opposite
        Private Shared Function Between(a As Vector3, b As Vector3) As Quaternion

            Dim dot = Vector3.Dot(a, b)

            ' Near-parallel directions, or NaN from normalizing a zero vector, give no turn.
            If dot > 0.999999F OrElse Not Single.IsFinite(dot) Then Return Quaternion.Identity
            ' The cross axis is X unless a lies nearly along X, then Z, so the cross product is
            ' never near zero.
            If dot < -0.999999F Then Return Quaternion.CreateFromAxisAngle(Vector3.Normalize(Vector3.Cross(a, If(MathF.Abs(a.X) < 0.9F, Vector3.UnitX, Vector3.UnitZ))), MathF.PI)
            ' Quaternion (a×b, 1+dot) normalized is the shortest arc: a=X, b=Y gives (0,0,1,1)/√2,
            ' a quarter turn about Z.
            Return Quaternion.Normalize(New Quaternion(Vector3.Cross(a, b), 1 + dot))

        End Function

        ' a turn in degrees as a matrix, and back
        Private Shared Function Turn(angles As Vector3) As Matrix4x4
            Return (New TransformComponent With {.RotationEulerDegrees = angles}).ToMatrix()
        End Function

        Private Shared Function Degrees(matrix As Matrix4x4, fallback As Vector3) As Vector3
            Dim moved As New TransformComponent()
            Dim problem As String = Nothing
            ' An undecomposable matrix gives the fallback.
            Return If(moved.TrySetMatrix(matrix, problem, False), moved.RotationEulerDegrees, fallback)
        End Function

        ' move a node's rest transform; where it has keys, every key moves by the same amount so
        ' that the performance is kept
        Private Sub MoveRest(node As SceneNode, position As Vector3?, rotation As Vector3?)

            Dim animation = node.Animation
            Dim time = AnimationTime

            If position.HasValue Then

                If animation.HasKeys(AnimationChannel.Position) Then

                    ' Every key and the rest shift by the same offset: keys giving (1,0,0) at the
                    ' playhead with (3,0,0) wanted move all by (2,0,0).
                    Dim carried = position.Value - animation.Evaluate(AnimationChannel.Position, time, node.Transform.Position)

                    For Each key In animation.Keys(AnimationChannel.Position)
                        animation = animation.WithKey(AnimationChannel.Position, key.Time, key.Value + carried, key.Ease)
                    Next

                    node.Transform.Position += carried

                Else

                    node.Transform.Position = position.Value

                End If

            End If

            If rotation.HasValue Then

                Dim animated = Turn(If(node.Kind = SceneNode.SceneNodeKind.Bone, animation.EvaluateTurn(time, node.Transform.RotationEulerDegrees), animation.Evaluate(AnimationChannel.Rotation, time, node.Transform.RotationEulerDegrees)))
                Dim inverseAnimated As Matrix4x4

                ' With no rotation keys, or an animated turn that can't be inverted, the rest turn
                ' is set outright.
                If animation.HasKeys(AnimationChannel.Rotation) AndAlso Matrix4x4.Invert(animated, inverseAnimated) Then

                    ' onto is the playhead turn undone then the wanted turn; post-multiplying
                    ' every key and the rest by it makes the playhead show the wanted turn and
                    ' keeps the keys' differences.
                    Dim onto = inverseAnimated * Turn(rotation.Value)

                    For Each key In animation.Keys(AnimationChannel.Rotation)
                        animation = animation.WithKey(AnimationChannel.Rotation, key.Time, Degrees(Turn(key.Value) * onto, key.Value), key.Ease)
                    Next

                    node.Transform.RotationEulerDegrees = Degrees(Turn(node.Transform.RotationEulerDegrees) * onto, node.Transform.RotationEulerDegrees)

                Else

                    node.Transform.RotationEulerDegrees = rotation.Value

                End If

            End If

            node.Animation = animation

        End Sub

#End Region

#Region "Placing a bone's joint"

        ' Place a bone's joint standing at its parent's tip: the parent turns to point at the new
        ' spot and its length follows; the bones at its tip keep their turn. False where there is
        ' nothing to place.
        Private Function MoveJoint(node As SceneNode, position As Vector3) As Boolean

            Dim parent = _viewModel.Scene.GetParent(node)

            ' The tip is taken as (0, BoneLength, 0) in the parent's own space, which holds only
            ' with a zero pivot.
            If parent Is Nothing OrElse parent.Kind <> SceneNode.SceneNodeKind.Bone OrElse parent.Transform.Pivot <> Vector3.Zero Then Return False

            Dim tip = New Vector3(0, parent.BoneLength, 0)

            If Vector3.Distance(node.Transform.Position, tip) > 0.001F * MathF.Max(1, parent.BoneLength) Then Return False

            If Vector3.Distance(position, node.Transform.Position) < 0.0000001F Then Return False

            Dim length = position.Length()
            ' Lengths under 0.0001 or over 1000000 are refused.
            If length < 0.0001F OrElse length > 1000000 Then Return False

            ' lie turns the parent's Y axis onto the new direction inside the parent's own frame,
            ' before its current turn.
            Dim lie = Matrix4x4.CreateFromQuaternion(Between(Vector3.UnitY, position / length))
            ' Children are gathered before BoneLength changes, as the tip test uses the old
            ' length.
            Dim children = parent.Children.Where(Function(bone) bone.Kind = SceneNode.SceneNodeKind.Bone AndAlso Vector3.Distance(bone.Transform.Position, tip) <= 0.001F * MathF.Max(1, parent.BoneLength)).ToList()
            Dim inverseLie As Matrix4x4

            ' Children are multiplied by the inverse of lie so their world turn stays as it was
            ' after the parent turns.
            If Not Matrix4x4.Invert(lie, inverseLie) Then Return False
            parent.Transform.ToMatrix()
            Dim goal = lie * Turn(parent.Transform.RotationEulerDegrees)

            MoveRest(parent, Nothing, Degrees(goal, parent.Transform.RotationEulerDegrees))
            parent.BoneLength = length

            For Each child In children

                child.Transform.Position = New Vector3(0, length, 0)
                Dim childTurn = Turn(child.Transform.RotationEulerDegrees) * inverseLie
                MoveRest(child, Nothing, Degrees(childTurn, child.Transform.RotationEulerDegrees))

            Next

            Return True

        End Function

        ' a frame whose Y axis is the matrix's Y column and whose X axis is its X column made
        ' square to it
        Private Shared Function Facing(matrix As Matrix4x4, ByRef frame As Matrix4x4) As Boolean

            Dim up = New Vector3(matrix.M21, matrix.M22, matrix.M23)
            Dim side = New Vector3(matrix.M11, matrix.M12, matrix.M13)
            ' Fails when the Y column is near zero or the X column lies along it; frame is then
            ' left untouched.
            If up.LengthSquared() < 0.000000000001F Then Return False
            up = Vector3.Normalize(up)
            side -= up * Vector3.Dot(side, up)
            If side.LengthSquared() < 0.000000000001F Then Return False
            side = Vector3.Normalize(side)
            Dim depth = Vector3.Cross(side, up)
            frame = New Matrix4x4(side.X, side.Y, side.Z, 0, up.X, up.Y, up.Z, 0, depth.X, depth.Y, depth.Z, 0, 0, 0, 0, 1)
            Return True

        End Function

#End Region

    End Class

End Namespace
