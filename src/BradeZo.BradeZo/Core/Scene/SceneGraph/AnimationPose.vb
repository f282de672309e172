Imports System.Numerics
Imports BradeZo.MeshImport
Imports BradeZo.BradeZo.Utils.Math

Namespace Core.Scene.SceneGraph

    ''' <summary>
    ''' Resolves animation into the live scene: clips, dolly paths, IK,
    ''' constraints, joint limits, mesh clips and skin bases.
    ''' </summary>
    Public Module AnimationPose

        ''' <summary>Inclusive ceiling on the bone count of an IK chain.</summary>
        Public Const MaxIkChain As Integer = 16

        ''' <summary>Samples per second, and the sample cap, for integrating carried travel.</summary>
        Private Const SteerSteps As Integer = 60
        Private Const MostSteerSteps As Integer = 4000

        ''' <summary>Does any node in the tree hold playable motion?</summary>
        Public Function HasMotion(roots As IEnumerable(Of SceneNode)) As Boolean
            For Each node In roots
                If Not node.Animation.IsEmpty OrElse node.Dolly IsNot Nothing OrElse node.Rig.Moves OrElse
                   node.MeshStrips.Length > 0 OrElse
                   (node.Kind = SceneNode.SceneNodeKind.Bone AndAlso node.IkTarget <> Guid.Empty) OrElse
                   HasMotion(node.Children) Then Return True
            Next
            Return False
        End Function

        ''' <summary>Is the bone posed: does it hold position or rotation keys (a bone's scale is never keyed)?</summary>
        Public Function HasPose(bone As SceneNode) As Boolean
            Return bone.Animation.HasKeys(AnimationChannel.Position) OrElse bone.Animation.HasKeys(AnimationChannel.Rotation)
        End Function

        ''' <summary>
        ''' Keys <paramref name="root"/> and the bones below it back to the clip at the time: each
        ''' bone with rotation keys gets a rotation key equal to its rest turn, so its own change
        ''' from rest is none there and the clip's turn shows alone. A key already at that time
        ''' keeps its easing. <paramref name="changeCount"/> is raised by one for each bone keyed.
        ''' </summary>
        Public Sub KeyRestTurn(root As SceneNode, time As Single, ByRef changeCount As Integer)
            If root.Kind = SceneNode.SceneNodeKind.Bone AndAlso root.Animation.HasKeys(AnimationChannel.Rotation) Then
                root.Animation = Keyed(root.Animation, AnimationChannel.Rotation, time, root.Transform.RotationEulerDegrees)
                changeCount += 1
            End If
            For Each child In root.Children
                KeyRestTurn(child, time, changeCount)
            Next
        End Sub

        ''' <summary>Lays a key, keeping the easing of a key already at that time.</summary>
        Public Function Keyed(animation As NodeAnimation, channel As AnimationChannel, time As Single, value As Vector3) As NodeAnimation
            Dim ease = KeyEase.Smooth
            For Each existing In animation.Keys(channel)
                ' Keys within 0.0005 s count as the same time; if several match, the last one's easing
                ' wins.
                If MathF.Abs(existing.Time - time) <= NodeAnimation.SameTime Then ease = existing.Ease
            Next
            Return animation.WithKey(channel, time, value, ease)
        End Function

        ''' <summary>Resolve the tree into this frame's pose.</summary>
        Public Function Apply(roots As List(Of SceneNode), time As Single) As List(Of SceneNode)
            Dim parents As Dictionary(Of SceneNode, SceneNode) = New Dictionary(Of SceneNode, SceneNode)()
            Dim nodes As Dictionary(Of Guid, SceneNode) = New Dictionary(Of Guid, SceneNode)()
            Dim ikNodes As List(Of SceneNode) = New List(Of SceneNode)()
            Dim rest As Dictionary(Of SceneNode, Matrix4x4) = New Dictionary(Of SceneNode, Matrix4x4)()
            Dim carried As List(Of SceneNode) = New List(Of SceneNode)()
            Dim tree As Dictionary(Of SceneNode, SceneNode) = ParentsOf(roots)
            Dim jointedMeshes As List(Of SceneNode) = New List(Of SceneNode)()
            Dim carriers As HashSet(Of SceneNode)

            ' tree comes from ParentsOf and reaches every node, so both lists cover the whole tree
            ' before any clip runs.
            For Each node In tree.Keys
                If node.SkinRoot <> Guid.Empty Then carried.Add(node)
                If node.Kind = SceneNode.SceneNodeKind.Mesh AndAlso node.MeshJoints.Length > 0 Then jointedMeshes.Add(node)
            Next

            ' Rest transforms are recorded before any clip is applied, for the
            ' meshes and skins that refer to them.
            If carried.Count > 0 OrElse jointedMeshes.Count > 0 Then
                For Each node In tree.Keys
                    rest(node) = node.Transform.ToMatrix()
                Next
            End If

            ' Parents, registry and the work lists of the later passes come from one walk.
            Dim constrained As List(Of SceneNode) = New List(Of SceneNode)()
            Dim limited As List(Of SceneNode) = New List(Of SceneNode)()
            Dim place As System.Action(Of SceneNode, SceneNode) = Sub(node As SceneNode, parent As SceneNode)
                                                                      parents(node) = parent
                                                                      nodes(node.NodeId) = node
                                                                      Dim clip As NodeAnimation = node.Animation
                                                                      If Not clip.IsEmpty Then
                                                                          ' Only a root bone takes its position from the clip;
                                                                          ' a child bone follows its parent joint.
                                                                          If Not (node.Kind = SceneNode.SceneNodeKind.Bone AndAlso parent IsNot Nothing AndAlso parent.Kind = SceneNode.SceneNodeKind.Bone) Then
                                                                              node.Transform.Position = clip.Evaluate(AnimationChannel.Position, time, node.Transform.Position)
                                                                          End If

                                                                          ' Bones take their rotation as an unwrapped turn.
                                                                          node.Transform.RotationEulerDegrees =
                                                                              If(node.Kind = SceneNode.SceneNodeKind.Bone,
                                                                                 clip.EvaluateTurn(time, node.Transform.RotationEulerDegrees),
                                                                                 clip.Evaluate(AnimationChannel.Rotation, time, node.Transform.RotationEulerDegrees))
                                                                          ' Scale keys are not applied to bones.
                                                                          If node.Kind <> SceneNode.SceneNodeKind.Bone Then node.Transform.Scale = clip.Evaluate(AnimationChannel.Scale, time, node.Transform.Scale)
                                                                      End If

                                                                      ' A dolly path overrides the node's position.
                                                                      If node.Dolly IsNot Nothing Then node.Transform.Position = node.Dolly.PositionAt(time)
                                                                      If node.Kind = SceneNode.SceneNodeKind.Bone AndAlso node.IkTarget <> Guid.Empty Then ikNodes.Add(node)
                                                                      If node.Rig.ConstraintCount > 0 Then constrained.Add(node)
                                                                      If node.Rig.Limited Then limited.Add(node)
                                                                      For Each child In node.Children
                                                                          place(child, node)
                                                                      Next
                                                                  End Sub
            For Each node In roots
                place(node, Nothing)
            Next

            ' Mesh clips drive the bones their meshes are bound to.
            carriers = New HashSet(Of SceneNode)()
            For Each node In jointedMeshes
                ' Mesh clips play before IK, so IK, constraints and limits can still adjust the
                ' bones they drive.
                If node.MeshStrips.Length > 0 AndAlso node.MeshClips.Length > 0 Then Play(node, time, nodes, parents, rest, carriers)
            Next

            ' Inverse kinematics, shallow bones first.
            For Each bone In ikNodes.OrderBy(Function(node) Depth(node, parents))
                Dim target As SceneNode = Nothing

                ' A target at or below a chain bone would move as the chain turns, so it is
                ' skipped. The pole below follows the same rule.
                If nodes.TryGetValue(bone.IkTarget, target) AndAlso Not IsWithin(target, bone, parents) Then
                    Dim pole As SceneNode = Nothing
                    Dim poleAt As Nullable(Of Vector3) = Nothing

                    If bone.Rig.IkPole <> Guid.Empty AndAlso nodes.TryGetValue(bone.Rig.IkPole, pole) AndAlso
                       Not IsWithin(pole, bone, parents) Then
                        poleAt = World(pole, parents).Translation
                    End If

                    Dim chain As List(Of SceneNode) = ChainOf(bone, parents)
                    Dim goal As Matrix4x4 = World(target, parents)

                    If bone.Rig.IkOrient Then
                        ' The chain above the last bone reaches the bone's base,
                        ' and the last bone takes the target's orientation.
                        Dim turned As Matrix4x4 = TurnOf(goal)
                        ' The second row is the target's Y axis, which is the bone's length axis
                        ' as Tip uses it.
                        Dim heading As Vector3 = Vector3.Normalize(New Vector3(turned.M21, turned.M22, turned.M23))

                        If chain.Count > 1 Then
                            ' The chain above aims the last bone's base one bone length short of
                            ' the goal along that axis, so its tip lands on the goal. For example,
                            ' a goal at (0, 5, 0) with heading Y and BoneLength 2 gives a base at
                            ' (0, 3, 0).
                            Reach(chain.Take(chain.Count - 1).ToList, Function() World(bone, parents).Translation,
                                  goal.Translation - heading * bone.BoneLength, poleAt, parents)
                        End If

                        ' The bone keeps its solved position and takes the target's rotation with
                        ' scale removed.
                        SetWorld(bone, turned * Matrix4x4.CreateTranslation(World(bone, parents).Translation), parents)
                    Else
                        ' The tip of the chain reaches the goal.
                        Reach(chain, Function() Tip(bone, parents), goal.Translation, poleAt, parents)
                    End If
                End If
            Next

            ' Rig constraints, after the IK solve and before limits.
            For Each node In constrained.OrderBy(Function(n) Depth(n, parents))

                For Each item In node.Rig.Constraints()
                    Dim driver As SceneNode = Nothing

                    ' An influence of zero or less does nothing. A driver that is the node itself,
                    ' or lies below it, is skipped, because moving the node would move the driver.
                    If Not (item.Influence <= 0) AndAlso nodes.TryGetValue(item.Target, driver) AndAlso
                       Not ReferenceEquals(driver, node) AndAlso Not IsBelow(driver, node, parents) Then
                        Constrain(node, item, World(driver, parents), parents)
                    End If
                Next
            Next

            ' Joint limits: each joint's wrapped turn is clamped to its authored range.
            For Each node In limited.OrderBy(Function(n) Depth(n, parents))
                Dim turn As Vector3 = node.Transform.RotationEulerDegrees
                Dim floor As Vector3 = node.Rig.LimitMin
                Dim ceiling As Vector3 = node.Rig.LimitMax
                ' Math.Clamp throws when a floor exceeds its ceiling, so LimitMin must not exceed
                ' LimitMax on any axis. Turns are wrapped before the clamp, so limits should lie
                ' in (-180, 180]. Limits run last and can undo part of an IK or constraint result.
                node.Transform.RotationEulerDegrees = New Vector3(
                    Math.Clamp(Wrapped(turn.X), floor.X, ceiling.X),
                    Math.Clamp(Wrapped(turn.Y), floor.Y, ceiling.Y),
                    Math.Clamp(Wrapped(turn.Z), floor.Z, ceiling.Z))
            Next

            ' Mesh joint matrices: each joint's inverse rest world times its
            ' current world; a mesh that moved off its rest carries that
            ' difference into every joint.
            For Each node In jointedMeshes
                ' There is one matrix per bound joint id. An id with no node, or with a rest world
                ' that cannot be inverted, keeps identity.
                Dim joints(node.MeshJoints.Length - 1) As Matrix4x4

                For index = 0 To joints.Length - 1
                    joints(index) = Matrix4x4.Identity
                    Dim joint As SceneNode = Nothing
                    Dim inverse As Matrix4x4

                    If nodes.TryGetValue(node.MeshJoints(index), joint) AndAlso
                       Matrix4x4.Invert(RestWorld(joint, parents, rest), inverse) Then joints(index) = inverse * World(joint, parents)
                Next

                Dim meshRest As Matrix4x4 = RestWorld(node, parents, rest)
                Dim worldInverse As Matrix4x4

                ' Close ignores the fourth column and allows 1e-6 per cell, so a mesh still at
                ' rest gets no edit.
                If Matrix4x4.Invert(World(node, parents), worldInverse) AndAlso Not Close(worldInverse * meshRest, Matrix4x4.Identity) Then
                    Dim edit = worldInverse * meshRest

                    For j = 0 To joints.Length - 1
                        joints(j) = edit * joints(j)
                    Next
                End If

                node.MeshPose = joints
            Next

            ' Live skin bases, bound to the skin's root bone.
            For Each node In carried
                Dim root As SceneNode = Nothing

                ' A skin whose root is missing or is not a bone keeps whatever SkinPose it already
                ' had.
                If nodes.TryGetValue(node.SkinRoot, root) AndAlso
                   root.Kind = SceneNode.SceneNodeKind.Bone Then
                    node.SkinPose = Bind(node, root, node.SkinSharpness, node.SkinDepth, rest, parents)
                End If
            Next

            ' Transforms are written into the given nodes, and the same list comes back.
            Return roots
        End Function

        ''' <summary>
        ''' The skin bases: the bones under the root, each with the transform
        ''' that carries its rest to its current pose.
        ''' </summary>
        Private Function Bind(skin As SceneNode, root As SceneNode, sharpness As Single, maxDepth As Integer, rest As Dictionary(Of SceneNode, Matrix4x4), parents As Dictionary(Of SceneNode, SceneNode)) As SkinBinding
            Dim span As HashSet(Of SceneNode) = New HashSet(Of SceneNode)()
            Dim mark As SceneNode = skin

            ' A root's parent is Nothing, and TryGetValue on a missing key also yields Nothing, so
            ' this walk ends.
            While mark IsNot Nothing
                span.Add(mark)
                parents.TryGetValue(mark, mark)
            End While

            ' Depth-first from the root, cut at the bone depth; a bone below a
            ' non-bone node keeps the nearest bone above it as parent.
            Dim bones As List(Of SkinBone) = New List(Of SkinBone)()
            Dim frontier As Stack(Of (node As SceneNode, parent As Integer, level As Integer)) = New Stack(Of (node As SceneNode, parent As Integer, level As Integer))()
            frontier.Push((root, -1, 0))

            ' Size cap.
            While frontier.Count > 0 AndAlso bones.Count < MaxIkChain * 2
                Dim front = frontier.Pop()
                Dim joint = front.node
                ' A maxDepth of zero or less means no cut. The level counts bones only, so
                ' non-bone nodes between bones use up no depth. A cut node's subtree is skipped
                ' too, because its children are never pushed.
                If maxDepth > 0 AndAlso front.level > maxDepth Then Continue While

                Dim head As Matrix4x4
                Dim inverse As Matrix4x4
                Dim usableBone As Boolean = joint.Kind = SceneNode.SceneNodeKind.Bone

                If usableBone Then
                    head = World(joint, parents)
                    usableBone = Matrix4x4.Invert(head, inverse)
                End If

                ' A bone's index is the count before it is added below. Only pushes happen in
                ' between, so its children receive the index it will have. A non-bone, or a bone
                ' whose world cannot be inverted, passes its own parent index down.
                Dim used As Integer = If(usableBone, bones.Count, front.parent)

                For index = joint.Children.Count - 1 To 0 Step -1
                    ' Children are pushed in reverse so they pop in their listed order. This keeps
                    ' every parent ahead of its children in the list.
                    frontier.Push((joint.Children(index), used, front.level + (If(joint.Kind = SceneNode.SceneNodeKind.Bone, 1, 0))))
                Next

                If usableBone Then
                    ' The inverse of the joint's world, then its rest up to the
                    ' first ancestor on the skin's own path, then that
                    ' ancestor's current world.
                    Dim driver As Matrix4x4 = Matrix4x4.Identity
                    Dim carrier As SceneNode = joint

                    While carrier IsNot Nothing AndAlso Not span.Contains(carrier)
                        ' rest must hold every node between here and the skin's path. Apply
                        ' records the whole tree whenever a skin exists, so this lookup finds
                        ' them.
                        driver *= rest(carrier)
                        parents.TryGetValue(carrier, carrier)
                    End While

                    If carrier IsNot Nothing Then driver *= World(carrier, parents)
                    ' With row vectors, this takes a point from the bone's current world into its
                    ' local space. It then goes out through the rest transforms up to the first
                    ' ancestor on the skin's own path, and then through that ancestor's current
                    ' world. A bone that lies on the skin's path itself gets identity.
                    Dim carried As Matrix4x4 = inverse * driver

                    ' A result that is not finite falls back to identity.
                    If Not SceneCompiler.MatrixFinite(carried) Then carried = Matrix4x4.Identity
                    bones.Add(New SkinBone With {.Head = head.Translation, .Tail = Tip(joint, parents), .ToRest = carried, .Parent = front.parent})
                End If
            End While

            bones = Near(skin, bones, parents)
            Dim stirs As Boolean = False

            For Each bone In bones
                Dim delta As Matrix4x4 = bone.ToRest - Matrix4x4.Identity
                Dim cells = {delta.M11, delta.M12, delta.M13, delta.M21, delta.M22, delta.M23,
                             delta.M31, delta.M32, delta.M33, delta.M41, delta.M42, delta.M43}

                For Each cell In cells
                    ' Only the 3x4 part is compared, with a tolerance of 1e-5.
                    If MathF.Abs(cell) > 0.00001F Then stirs = True
                Next
            Next

            ' A skin that no bone moves gets no binding.
            Return If(stirs AndAlso bones.Count > 0, New SkinBinding(bones, sharpness), Nothing)
        End Function

        ''' <summary>
        ''' Keeps the bones that touch the skin's bounds (or else the nearest
        ''' one), each re-parented to its nearest kept ancestor.
        ''' </summary>
        Private Function Near(skin As SceneNode, bones As List(Of SkinBone), parents As Dictionary(Of SceneNode, SceneNode)) As List(Of SkinBone)
            If bones.Count = 0 Then Return bones
            Dim shell As BoundingBox = BoundingBox.Empty
            Dim gather As System.Action(Of SceneNode) = Sub(node As SceneNode)
                                                            If node.Kind = SceneNode.SceneNodeKind.Primitive AndAlso node.IsVisible Then
                                                                Try
                                                                    shell = BoundingBox.Union(shell, SceneCompiler.GetPrimitiveBounds(node.Primitive, node.PrimitiveParameters, node.SelfSmoothRadius, World(node, parents), node.Elongation, node.RevolutionAngleDegrees))
                                                                Catch ex As Exception When TypeOf ex Is ArgumentException OrElse TypeOf ex Is InvalidOperationException
                                                                End Try
                                                            End If

                                                            For Each child In node.Children
                                                                gather(child)
                                                            Next
                                                        End Sub
            gather(skin)
            ' Bounds that are empty or not finite leave every bone kept.
            If Not shell.IsValid() OrElse Not shell.IsFinite Then Return bones
            ' The bounds grow by 0.5% of their diagonal so bones lying just on the surface still
            ' count. A diagonal of 2 gives 0.01.
            shell = shell.Expanded(0.005F * shell.Size.Length())
            ' Each bone's distance to the bounds, sampled along its rest segment.
            Dim cling(bones.Count - 1) As Single

            For index = 0 To bones.Count - 1
                ' Head and Tail are current world positions, and ToRest carries them to the bone's
                ' rest placement.
                Dim head As Vector3 = Vector3.Transform(bones(index).Head, bones(index).ToRest)
                Dim tail As Vector3 = Vector3.Transform(bones(index).Tail, bones(index).ToRest)
                cling(index) = Single.MaxValue

                For sample = 0 To MaxIkChain
                    ' Dividing by the loop bound MaxIkChain makes the samples run exactly from head
                    ' to tail.
                    Dim station As Vector3 = Vector3.Lerp(head, tail, CSng(sample) / MaxIkChain)
                    ' Clamping into the box gives its nearest point, so any sample inside the box
                    ' has distance zero.
                    cling(index) = MathF.Min(cling(index), Vector3.Distance(station, Vector3.Clamp(station, shell.Min, shell.Max)))
                Next
            Next

            Dim keep(bones.Count - 1) As Boolean
            Dim any As Boolean = False

            For index = 0 To bones.Count - 1
                keep(index) = cling(index) <= 0
                any = any OrElse keep(index)
            Next

            ' When no bone touches the bounds, the first bone with the least distance is kept
            ' alone, so a skin with bones always keeps one.
            If Not any Then keep(Array.IndexOf(cling, cling.Min())) = True
            Dim held As List(Of SkinBone) = New List(Of SkinBone)()
            Dim remap(bones.Count - 1) As Integer

            For n = 0 To bones.Count - 1
                remap(n) = -1

                If keep(n) Then
                    Dim bone As SkinBone = bones(n)
                    Dim parent As Integer = bone.Parent
                    While parent >= 0 AndAlso Not keep(parent)
                        parent = bones(parent).Parent
                    End While

                    ' The nearest kept ancestor.
                    bone.Parent = If(parent < 0, -1, remap(parent))
                    remap(n) = held.Count
                    held.Add(bone)
                End If
            Next

            Return held
        End Function

        ''' <summary>The current world transform, rig edits included.</summary>
        Public Function World(node As SceneNode, parents As Dictionary(Of SceneNode, SceneNode)) As Matrix4x4
            Dim value As Matrix4x4 = node.Transform.ToMatrix()
            Dim father As SceneNode = Nothing

            While parents.TryGetValue(node, father) AndAlso father IsNot Nothing
                ' With row vectors, the local transform applies first, then each parent outward.
                value *= father.Transform.ToMatrix()
                node = father
            End While

            Return value
        End Function

        ''' <summary>Each node's parent, Nothing for a root.</summary>
        Public Function ParentsOf(roots As IEnumerable(Of SceneNode)) As Dictionary(Of SceneNode, SceneNode)
            Dim parents As Dictionary(Of SceneNode, SceneNode) = New Dictionary(Of SceneNode, SceneNode)()
            Dim place As System.Action(Of SceneNode, SceneNode) = Sub(node As SceneNode, parent As SceneNode)
                                                                      parents(node) = parent

                                                                      For Each child In node.Children
                                                                          place(child, node)
                                                                      Next
                                                                  End Sub
            For Each node In roots
                place(node, Nothing)
            Next
            Return parents
        End Function

        ''' <summary>The number of ancestors above a node.</summary>
        Private Function Depth(node As SceneNode, parents As Dictionary(Of SceneNode, SceneNode)) As Integer
            Dim value As Integer = 0
            Dim father As SceneNode = Nothing

            While parents.TryGetValue(node, father) AndAlso father IsNot Nothing
                value += 1
                node = father
            End While

            Return value
        End Function

        ''' <summary>Does 'node' lie at or below any bone of the chain ending at 'ancestor'?</summary>
        Private Function IsWithin(node As SceneNode, ancestor As SceneNode, parents As Dictionary(Of SceneNode, SceneNode)) As Boolean
            Dim span = ChainOf(ancestor, parents)
            Dim scan As SceneNode = node

            ' Returns true when the node or any of its ancestors is a chain bone.
            While scan IsNot Nothing
                If span.Contains(scan) Then Return True
                parents.TryGetValue(scan, scan)
            End While

            Return False
        End Function

        ''' <summary>The bone and its bone ancestors, up to its chain length, root first.</summary>
        Private Function ChainOf(bone As SceneNode, parents As Dictionary(Of SceneNode, SceneNode)) As List(Of SceneNode)
            Dim chain = New List(Of SceneNode) From {bone}
            Dim father As SceneNode = Nothing

            ' IkChain is clamped to 1..16, and the walk also stops at the first parent that is not
            ' a bone. For example, IkChain 3 under two bone ancestors gives grandparent, parent,
            ' bone.
            While chain.Count < Math.Clamp(bone.IkChain, 1, MaxIkChain) AndAlso
                  parents.TryGetValue(chain(0), father) AndAlso father IsNot Nothing AndAlso
                  father.Kind = SceneNode.SceneNodeKind.Bone
                chain.Insert(0, father)
            End While

            Return chain
        End Function

        ''' <summary>A bone's tip in world space.</summary>
        Public Function Tip(bone As SceneNode, parents As Dictionary(Of SceneNode, SceneNode)) As Vector3
            Return Vector3.Transform(New Vector3(0, bone.BoneLength, 0), World(bone, parents))
        End Function

        ''' <summary>Reach the goal while keeping every segment length.</summary>
        ''' <remarks>
        ''' Segment lengths are the current distances between the joints and
        ''' the effector.
        ''' </remarks>
        Private Sub Reach(chain As List(Of SceneNode), effector As Func(Of Vector3), target As Vector3, pole As Nullable(Of Vector3), parents As Dictionary(Of SceneNode, SceneNode))
            If chain.Count = 0 Then Return
            ' points holds one more entry than the chain, and the last entry is the effector.
            ' Lengths come from the current pose, not from BoneLength.
            Dim points(chain.Count) As Vector3

            For index = 0 To chain.Count - 1
                points(index) = World(chain(index), parents).Translation
            Next

            points(chain.Count) = effector()
            Dim lengths(chain.Count - 1) As Single
            Dim total As Single = 0

            For index = 0 To chain.Count - 1
                lengths(index) = Vector3.Distance(points(index), points(index + 1))
                total += lengths(index)
            Next

            ' A chain with almost no total length cannot bend, so it is left unchanged.
            If total < 0.000001F Then Return
            Dim root As Vector3 = points(0)

            ' Out of reach: the chain points straight at the goal.
            If Vector3.Distance(root, target) >= total Then
                Dim ahead As Vector3 = Vector3.Normalize(target - root)

                For index = 0 To chain.Count - 1
                    points(index + 1) = points(index) + ahead * lengths(index)
                Next
            Else
                ' FABRIK.
                Dim line As Vector3 = points(chain.Count) - root

                If line.LengthSquared() > 0.000000000001F AndAlso chain.Count > 1 Then
                    line = Vector3.Normalize(line)
                    Dim bow As Single = 0

                    For index = 1 To chain.Count - 1
                        Dim cast = points(index) - root
                        ' bow is the furthest any inner joint lies off the line from the root to
                        ' the effector.
                        bow = MathF.Max(bow, (cast - line * Vector3.Dot(cast, line)).Length())
                    Next

                    ' A straight chain has no bending plane: the pole picks one,
                    ' failing that any perpendicular, and the inner joints are
                    ' nudged off the line.
                    If bow < 0.0001F * total Then
                        Dim plane = If(pole.HasValue, pole.Value - root, Vector3.Zero)
                        plane -= line * Vector3.Dot(plane, line)

                        ' Crossing with Z, or with X when the line lies near Z, gives a
                        ' perpendicular that cannot vanish.
                        If plane.LengthSquared() < 0.000000000001F Then plane = Vector3.Cross(line, If(MathF.Abs(line.Z) < 0.9F, Vector3.UnitZ, Vector3.UnitX))
                        plane = Vector3.Normalize(plane)

                        For index = 1 To chain.Count - 1
                            ' Each inner joint moves by 2% of the total length, so FABRIK bends
                            ' the chain in that plane.
                            points(index) += plane * (0.02F * total)
                        Next
                    End If
                End If

                ' Backward and forward passes, at most 24.
                Dim swings As Integer = 1

                While swings <= 24
                    points(chain.Count) = target

                    For index = chain.Count - 1 To 0 Step -1
                        ' The backward pass pins the tip to the goal and the forward pass pins the
                        ' root back. Toward returns Y for coincident points, so segment lengths
                        ' survive.
                        points(index) = points(index + 1) + Toward(points(index + 1), points(index)) * lengths(index)
                    Next

                    points(0) = root

                    For index = 0 To chain.Count - 1
                        points(index + 1) = points(index) + Toward(points(index), points(index + 1)) * lengths(index)
                    Next

                    ' The loop stops once the tip is within 1e-4 of the total length from the
                    ' goal. For example, a total of 2 stops inside 0.0002.
                    If Vector3.DistanceSquared(points(chain.Count), target) < 0.00000001F * total * total Then Exit While
                    swings += 1
                End While

                ' Each inner joint is turned about its neighbours' line toward the pole.
                If pole.HasValue Then

                    For index = 1 To chain.Count - 1
                        Dim parent = points(index - 1)
                        Dim heading = points(index + 1) - parent

                        If heading.LengthSquared() < 0.000000000001F Then Continue For
                        heading = Vector3.Normalize(heading)
                        Dim drawn = points(index) - parent
                        Dim aimed = pole.Value - parent
                        Dim flatA = drawn - heading * Vector3.Dot(drawn, heading)
                        Dim flatB = aimed - heading * Vector3.Dot(aimed, heading)
                        ' These are the joint and pole directions with their part along the
                        ' neighbours' line removed. If either is near zero, the joint is left as
                        ' it is.
                        If flatA.LengthSquared() < 0.000000000001F OrElse flatB.LengthSquared() < 0.000000000001F Then Continue For
                        points(index) = parent + Vector3.Transform(drawn, Between(Vector3.Normalize(flatA), Vector3.Normalize(flatB)))
                    Next
                End If
            End If

            ' Each bone turns about its own origin to point at its solved position.
            For index = 0 To chain.Count - 1
                Dim bone = chain(index)
                Dim posed As Matrix4x4 = World(bone, parents)
                Dim anchor As Vector3 = posed.Translation
                ' The effector is read again here instead of taken from the points array, because
                ' turning the earlier bones has already moved it. This is why it is passed as a
                ' function.
                Dim currentEnd As Vector3 = If(index = chain.Count - 1, effector(), World(chain(index + 1), parents).Translation)
                Dim turn As Quaternion = Between(Toward(anchor, currentEnd), Toward(anchor, points(index + 1)))
                ' Bones are turned root first, and each World call sees the turns already made
                ' above it.
                SetWorld(bone, posed * Matrix4x4.CreateTranslation(-anchor) * Matrix4x4.CreateFromQuaternion(turn) * Matrix4x4.CreateTranslation(anchor), parents)
            Next
        End Sub

        ''' <summary>Set a node's local transform so that its world becomes the given one.</summary>
        Private Sub SetWorld(node As SceneNode, worldMatrix As Matrix4x4, parents As Dictionary(Of SceneNode, SceneNode))
            Dim father As SceneNode = Nothing
            parents.TryGetValue(node, father)
            Dim local As Matrix4x4

            ' The local transform is the world times the inverse parent world. If the parent world
            ' cannot be inverted, the node is left unchanged.
            If Matrix4x4.Invert(If(father Is Nothing, Matrix4x4.Identity, World(father, parents)), local) Then node.Transform.TrySetMatrix(worldMatrix * local, Nothing, True)
        End Sub

        ''' <summary>Move a node toward a constraint target by the constraint's influence.</summary>
        Private Sub Constrain(node As SceneNode, constraint As NodeConstraint, target As Matrix4x4, parents As Dictionary(Of SceneNode, SceneNode))
            Dim posed As Matrix4x4 = World(node, parents)
            Dim influence As Single = Math.Clamp(constraint.Influence, 0F, 1F)

            Select Case constraint.Kind
                Case ConstraintKind.CopyLocation
                    posed.Translation = Vector3.Lerp(posed.Translation, target.Translation, influence)

                Case ConstraintKind.CopyRotation
                    Dim scaleA As Vector3, turnA As Quaternion, locA As Vector3
                    Dim scaleB As Vector3, turnB As Quaternion, locB As Vector3

                    If Not Matrix4x4.Decompose(posed, scaleA, turnA, locA) OrElse
                       Not Matrix4x4.Decompose(target, scaleB, turnB, locB) Then Return

                    ' The node keeps its own scale and location. If either matrix fails to
                    ' decompose, the node is left unchanged.
                    posed = Matrix4x4.CreateScale(scaleA) * Matrix4x4.CreateFromQuaternion(Quaternion.Slerp(turnA, turnB, influence)) * Matrix4x4.CreateTranslation(locA)

                Case Else
                    ' The node's working axis (a bone's Y, otherwise Z) is turned
                    ' toward the target about the node's origin.
                    Dim axis As Vector3 = If(node.Kind = SceneNode.SceneNodeKind.Bone,
                                             New Vector3(posed.M21, posed.M22, posed.M23),
                                             New Vector3(posed.M31, posed.M32, posed.M33))
                    Dim anchor As Vector3 = posed.Translation

                    If axis.LengthSquared() < 0.000000000001F OrElse
                       Vector3.DistanceSquared(target.Translation, anchor) < 0.000000000001F Then Return

                    ' Slerp from identity scales the aiming turn by influence, so 0.5 turns half
                    ' way.
                    Dim turn As Quaternion = Quaternion.Slerp(Quaternion.Identity, Between(Vector3.Normalize(axis), Toward(anchor, target.Translation)), influence)
                    posed = posed * Matrix4x4.CreateTranslation(-anchor) * Matrix4x4.CreateFromQuaternion(turn) * Matrix4x4.CreateTranslation(anchor)
            End Select

            SetWorld(node, posed, parents)
        End Sub

        ''' <summary>Pose the bones a mesh is bound to from the mesh's clips.</summary>
        Private Sub Play(mesh As SceneNode, time As Single, byId As Dictionary(Of Guid, SceneNode), parents As Dictionary(Of SceneNode, SceneNode), rest As Dictionary(Of SceneNode, Matrix4x4), carriers As HashSet(Of SceneNode))
            Dim asset As MeshAsset = MeshAsset.TryLoad(mesh.MeshSource)

            If asset Is Nothing Then Return
            Dim ready As ClipPlayer.Playback = ClipPlayer.Prepare(asset, mesh.MeshClips, mesh.MeshStrips)
            If ready Is Nothing Then Return
            Dim pose As JointPose() = Nothing
            Dim travel As Vector3 = Nothing
            ready.Pose(time, pose, travel)
            ' File joints are matched to the mesh's bound joints by position.
            Dim fileJoints As List(Of ImportedJoint) = asset.Imported.Joints
            ' Joints are paired by index, so only the shortest of the three lists counts.
            Dim count As Integer = Math.Min(Math.Min(fileJoints.Count, mesh.MeshJoints.Length), pose.Length)
            ' When a single carrier bone holds every root joint, the clip's
            ' travel is taken off the root joints and moves the carrier instead.
            Dim carrier As SceneNode = CarrierOf(mesh, fileJoints, count, byId, parents)
            ' Add runs before the travel test, so the first mesh under a carrier claims it for the
            ' frame even with zero travel. A later mesh under the same carrier keeps the travel in
            ' its root joints.
            If carrier IsNot Nothing AndAlso carriers.Add(carrier) AndAlso travel.LengthSquared() > 0 Then

                For j = 0 To count - 1
                    ' Travel is taken off the root joints so it is not applied twice, once in the
                    ' joints and once through the carrier.
                    If fileJoints(j).Parent < 0 Then pose(j).Place -= travel
                Next

                Dim meshLocal As Matrix4x4
                ' rest holds the mesh's transform from before this frame's clips; without an
                ' entry, the current transform is used.
                If Not rest.TryGetValue(mesh, meshLocal) Then meshLocal = mesh.Transform.ToMatrix()
                Dim carriedBy As Vector3 = Steered(ready, carrier, meshLocal, time, travel)
                carrier.Transform.Position += carriedBy
                carrier.Carried = carriedBy
            End If

            ' Each joint's file world, moved from the file's rest onto the
            ' bound bone's rest world.
            Dim binding As Matrix4x4 = RestWorld(mesh, parents, rest)
            Dim filed(count - 1) As Matrix4x4
            Dim skinned(count - 1) As Matrix4x4
            Dim holder(count - 1) As SceneNode
            Dim slot As New Dictionary(Of SceneNode, Integer)

            For index = 0 To count - 1
                Dim above As Integer = fileJoints(index).Parent
                ' A parent's file world is read from this same array, so each joint must follow
                ' its parent in the file's list. A parent index at or past count is treated as no
                ' parent.
                filed(index) = If(above >= 0 AndAlso above < count, pose(index).ToMatrix() * filed(above), pose(index).ToMatrix())
                Dim joint As SceneNode = Nothing
                Dim inverse As Matrix4x4

                If byId.TryGetValue(mesh.MeshJoints(index), joint) AndAlso joint.Kind = SceneNode.SceneNodeKind.Bone AndAlso
                   Matrix4x4.Invert(fileJoints(index).RestWorld * binding, inverse) Then
                    ' In row-vector order, this applies the bone's rest world, then moves into the
                    ' file joint's rest space through the mesh's rest world, then back out through
                    ' the posed file joint. The result is the file joint's motion from rest,
                    ' placed onto the bound bone.
                    skinned(index) = RestWorld(joint, parents, rest) * (inverse * (filed(index) * binding))
                    holder(index) = joint
                    ' When two file joints bind one bone, slot keeps the later index.
                    slot(joint) = index
                End If
            Next

            ' Each bound bone is re-expressed relative to its parent: the
            ' driven turn and place, plus the bone's own edit from its rest.
            For index = 0 To count - 1
                Dim bone As SceneNode = holder(index)
                If bone Is Nothing Then Continue For
                Dim parent As SceneNode = Nothing
                parents.TryGetValue(bone, parent)
                Dim above As Integer
                Dim toChild As Matrix4x4

                ' A bound parent is measured against its driven world, an unbound parent against
                ' its rest world, and a root against identity.
                If Matrix4x4.Invert(If(parent IsNot Nothing AndAlso slot.TryGetValue(parent, above), skinned(above), If(parent Is Nothing, Matrix4x4.Identity, RestWorld(parent, parents, rest))), toChild) Then
                    Dim driven As JointPose = JointPose.Of(skinned(index) * toChild)
                    Dim restLocal As Matrix4x4
                    If Not rest.TryGetValue(bone, restLocal) Then restLocal = bone.Transform.ToMatrix()
                    Dim rested As JointPose = JointPose.Of(restLocal)
                    Dim held As JointPose = JointPose.Of(bone.Transform.ToMatrix())
                    ' Transposing a pure rotation inverts it. This keeps the bone's own change
                    ' from rest, such as a keyframe clip applied earlier this frame, on top of the
                    ' driven turn.
                    Dim matrix As Matrix4x4 = Matrix4x4.CreateFromQuaternion(held.Turn) * Matrix4x4.Transpose(Matrix4x4.CreateFromQuaternion(rested.Turn)) * Matrix4x4.CreateFromQuaternion(driven.Turn)
                    Dim at As Vector3 = driven.Place + (held.Place - rested.Place)
                    bone.Transform.TrySetMatrix(matrix * Matrix4x4.CreateTranslation(at), Nothing, False)
                End If
            Next
        End Sub

        ''' <summary>
        ''' The mesh's carrier: the mesh's parent, a bone that has a parent of
        ''' its own, when every root joint of the file is bound to a child of it.
        ''' </summary>
        Private Function CarrierOf(mesh As SceneNode, fileJoints As IReadOnlyList(Of ImportedJoint), count As Integer, byId As Dictionary(Of Guid, SceneNode), parents As Dictionary(Of SceneNode, SceneNode)) As SceneNode
            Dim above As SceneNode = Nothing

            If Not parents.TryGetValue(mesh, above) OrElse above Is Nothing OrElse above.Kind <> SceneNode.SceneNodeKind.Bone Then Return Nothing
            Dim mover As SceneNode = Nothing
            If Not parents.TryGetValue(above, mover) OrElse mover Is Nothing Then Return Nothing

            ' With no root joint among the first count joints, nothing is checked and the bone is
            ' returned.
            For index = 0 To count - 1
                If fileJoints(index).Parent < 0 Then
                    Dim joint As SceneNode = Nothing
                    Dim owner As SceneNode = Nothing
                    If Not byId.TryGetValue(mesh.MeshJoints(index), joint) OrElse
                       Not parents.TryGetValue(joint, owner) OrElse Not ReferenceEquals(owner, above) Then Return Nothing
                End If
            Next

            Return above
        End Function

        ''' <summary>The carrier's travel at a time, turned by the carrier's animated rotation and scale.</summary>
        ''' <remarks>
        ''' Without rotation or scale keys, or at or before the clip start, the
        ''' travel is turned once; otherwise it is integrated in steps.
        ''' </remarks>
        Private Function Steered(ready As ClipPlayer.Playback, carrier As SceneNode, meshLocal As Matrix4x4, time As Single, travel As Vector3) As Vector3
            Dim animation As NodeAnimation = carrier.Animation
            Dim rotation As Vector3 = carrier.Transform.RotationEulerDegrees
            Dim scale As Vector3 = carrier.Transform.Scale
            Dim shear As Vector3 = carrier.Transform.Shear

            Dim sample As Func(Of Single, Matrix4x4) = Function(at) (New TransformComponent With {
                    .RotationEulerDegrees = If(animation.HasKeys(AnimationChannel.Rotation), animation.Evaluate(AnimationChannel.Rotation, at, rotation), rotation),
                    .Scale = If(animation.HasKeys(AnimationChannel.Scale), animation.Evaluate(AnimationChannel.Scale, at, scale), scale), .Shear = shear}).ToMatrix()
            Dim start As Single = ready.Start

            ' Not binds tighter than AndAlso and OrElse, so this reads: (no rotation keys and no
            ' scale keys) or time at or before the start.
            If Not animation.HasKeys(AnimationChannel.Rotation) AndAlso Not animation.HasKeys(AnimationChannel.Scale) OrElse time <= start Then
                Return Vector3.TransformNormal(Vector3.TransformNormal(travel, meshLocal), sample(time))
            End If

            Dim length As Single = time - start
            ' Sampling runs at 60 per second, capped at 4000. For example, 2.5 s gives 150
            ' samples. Past about 66.7 s, each sample spans more time.
            Dim samples As Integer = CInt(Math.Clamp(MathF.Ceiling(length * SteerSteps), 1.0F, CSng(MostSteerSteps)))
            Dim moved As Vector3 = Vector3.Zero
            ' Travel goes first through the mesh's rest local transform, then through the
            ' carrier's sampled rotation and scale. TransformNormal drops any translation.
            Dim prior As Vector3 = Vector3.TransformNormal(ready.Travel(start), meshLocal)

            For index = 1 To samples
                ' The last sample uses the given travel exactly, so the steps sum to the travel
                ' minus the travel at the clip start.
                Dim point As Vector3 = Vector3.TransformNormal(If(index = samples, travel, ready.Travel(start + length * index / samples)), meshLocal)
                ' Each step is turned by the carrier's rotation and scale at the step's midpoint.
                moved += Vector3.TransformNormal(point - prior, sample(start + length * (index - 0.5F) / samples))
                prior = point
            Next

            Return moved
        End Function

        ''' <summary>Tolerant matrix equality.</summary>
        Private Function Close(a As Matrix4x4, b As Matrix4x4) As Boolean
            Dim difference As Matrix4x4 = a - b
            Dim cells = {difference.M11, difference.M12, difference.M13, difference.M21, difference.M22, difference.M23,
                         difference.M31, difference.M32, difference.M33, difference.M41, difference.M42, difference.M43}

            For Each cell In cells
                If MathF.Abs(cell) > 0.000001F Then Return False
            Next

            Return True
        End Function

        ''' <summary>A node's world transform built from the recorded rest transforms where there are any.</summary>
        Private Function RestWorld(node As SceneNode, parents As Dictionary(Of SceneNode, SceneNode), rest As Dictionary(Of SceneNode, Matrix4x4)) As Matrix4x4
            Dim value As Matrix4x4 = Matrix4x4.Identity

            While node IsNot Nothing
                Dim at As Matrix4x4

                value *= If(rest.TryGetValue(node, at), at, node.Transform.ToMatrix())
                parents.TryGetValue(node, node)
            End While

            Return value
        End Function

        ''' <summary>The normalized rotation part of a matrix.</summary>
        Private Function TurnOf(matrix As Matrix4x4) As Matrix4x4
            Dim right As Vector3 = New Vector3(matrix.M11, matrix.M12, matrix.M13)
            Dim head As Vector3 = New Vector3(matrix.M21, matrix.M22, matrix.M23)
            Dim forward As Vector3 = New Vector3(matrix.M31, matrix.M32, matrix.M33)
            ' Each axis is normalized on its own, which removes scale but not shear. A zero axis
            ' falls back to the matching unit axis.
            right = If(right.LengthSquared() > 0, Vector3.Normalize(right), Vector3.UnitX)
            head = If(head.LengthSquared() > 0, Vector3.Normalize(head), Vector3.UnitY)
            forward = If(forward.LengthSquared() > 0, Vector3.Normalize(forward), Vector3.UnitZ)
            Return New Matrix4x4(right.X, right.Y, right.Z, 0, head.X, head.Y, head.Z, 0, forward.X, forward.Y, forward.Z, 0, 0, 0, 0, 1)
        End Function

        Private Function Wrapped(degrees As Single) As Single
            ' Mod keeps the sign of the dividend, so -190 stays -190 here and the next lines bring
            ' it to 170. The result lies in (-180, 180]: 540 gives 180, and -180 gives 180.
            Dim turn As Single = degrees Mod 360.0F

            If turn > 180.0F Then turn -= 360.0F
            If turn <= -180.0F Then turn += 360.0F
            Return turn
        End Function

        ''' <summary>Is 'node' strictly below 'ancestor'?</summary>
        Private Function IsBelow(node As SceneNode, ancestor As SceneNode, parents As Dictionary(Of SceneNode, SceneNode)) As Boolean
            Dim father As SceneNode = Nothing
            ' The walk starts at the parent, so a node is never below itself.
            parents.TryGetValue(node, father)

            While father IsNot Nothing
                If ReferenceEquals(father, ancestor) Then Return True
                parents.TryGetValue(father, father)
            End While

            Return False
        End Function

        Private Function Toward(start As Vector3, finish As Vector3) As Vector3
            Dim value As Vector3 = finish - start
            ' Coincident points give UnitY instead of a NaN direction.
            Return If(value.LengthSquared() < 0.000000000001F, Vector3.UnitY, Vector3.Normalize(value))
        End Function

        Private Function Between(a As Vector3, b As Vector3) As Quaternion
            Dim dot As Single = Vector3.Dot(a, b)

            If dot > 0.999999F Then Return Quaternion.Identity
            ' Opposite vectors have no single axis, so any axis perpendicular to a gives the half
            ' turn. Crossing with X, or with Z when a lies near X, keeps that cross product from
            ' vanishing.
            If dot < -0.999999F Then Return Quaternion.CreateFromAxisAngle(Vector3.Normalize(Vector3.Cross(a, If(MathF.Abs(a.X) < 0.9F, Vector3.UnitX, Vector3.UnitZ))), MathF.PI)
            ' For unit a and b, the cross product with w = 1 + dot, once normalized, turns a onto
            ' b. For example, a = X and b = Y give (0, 0, 1, 1) / √2, a quarter turn about Z. Both
            ' inputs must already be unit length.
            Return Quaternion.Normalize(New Quaternion(Vector3.Cross(a, b), 1.0F + dot))
        End Function

    End Module

End Namespace
