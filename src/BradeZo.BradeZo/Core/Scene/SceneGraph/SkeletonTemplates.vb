Imports System.Numerics

Namespace Core.Scene.SceneGraph

    ''' <summary>
    ''' Built-in creature rig templates. Each is a forward-kinematics bone
    ''' hierarchy in world space (y up, -z the creature's front, +x the
    ''' creature's left), with IK chains wired to targets so limbs can be
    ''' posed directly. A built template is an ordinary node tree.
    ''' </summary>
    Public Module SkeletonTemplates
        ''' <summary>
        ''' Build indexes this with CInt(template), so the order must match the SkeletonTemplate
        ''' values.
        ''' </summary>
        Public ReadOnly Names As String() = {"Human", "Quadruped", "Bird", "Fish", "Snake", "Spider", "Insect", "Tentacle"}

        ' ---- compact description of a rig: bones with world-space joints ----
        Private Structure BoneSpec
            Public Name As String
            Public Parent As String
            Public Head As Vector3
            Public Tail As Vector3
            Public IkChain As Integer     ' 0 = no IK on this bone; else the length of the IK chain ending at this bone
        End Structure

        Private Function V(x As Single, y As Single, z As Single) As Vector3
            Return New Vector3(x, y, z)
        End Function

        Private Class Rig
            Public ReadOnly Bones As New List(Of BoneSpec)()

            Public Sub Add(name As String, parent As String, head As Vector3, tail As Vector3, Optional ikChain As Integer = 0)
                Bones.Add(New BoneSpec With {.Name = name, .Parent = parent, .Head = head, .Tail = tail, .IkChain = ikChain})
            End Sub

            ' A chain sharing the joint points: a→b→c→d (boneNames.Length + 1 points).
            Public Sub Chain(boneNames As String(), parent As String, points As Vector3(), Optional ikChain As Integer = 0)
                ' points must hold boneNames.Length + 1 entries, and only the last bone gets
                ' ikChain.
                For i As Integer = 0 To boneNames.Length - 1
                    Add(boneNames(i), If(i = 0, parent, boneNames(i - 1)), points(i), points(i + 1),
                        If(i = boneNames.Length - 1, ikChain, 0))
                Next
            End Sub

            ' Mirror every prefix-named bone to the other side (x → −x).
            Public Sub Mirror(prefix As String)
                ' ToList takes a snapshot, since Bones.Add inside the loop would otherwise change
                ' the list being enumerated. Only the first character is replaced by "R". A parent
                ' without the prefix, such as "Chest", is shared by both sides.
                For Each b In Bones.Where(Function(bone As BoneSpec) bone.Name.StartsWith(prefix, StringComparison.Ordinal)).ToList()
                    Bones.Add(New BoneSpec With {
                        .Name = "R" & b.Name.Substring(1),
                        .Parent = If(b.Parent IsNot Nothing AndAlso b.Parent.StartsWith(prefix, StringComparison.Ordinal),
                                             "R" & b.Parent.Substring(1), b.Parent),
                        .Head = b.Head * New Vector3(-1, 1, 1),
                        .Tail = b.Tail * New Vector3(-1, 1, 1),
                        .IkChain = b.IkChain})
                Next
            End Sub
        End Class

        Private Function Define(template As SkeletonTemplate) As Rig
            Dim skeleton As New Rig()
            Select Case template
                Case SkeletonTemplate.Human
                    skeleton.Add("Hips", Nothing, V(0, 1.0F, 0), V(0, 1.15F, 0))
                    skeleton.Chain({"Spine", "Chest", "Neck", "Head"}, "Hips",
                              {V(0, 1.15F, 0), V(0, 1.38F, 0.01F), V(0, 1.58F, 0.0F), V(0, 1.7F, -0.02F), V(0, 1.92F, -0.02F)})
                    skeleton.Add("L shoulder", "Chest", V(0.04F, 1.55F, 0), V(0.18F, 1.56F, 0.01F))
                    skeleton.Chain({"L upper arm", "L forearm"}, "L shoulder",
                              {V(0.18F, 1.56F, 0.01F), V(0.46F, 1.55F, 0.05F), V(0.72F, 1.55F, 0)}, 2)
                    skeleton.Add("L hand", "L forearm", V(0.72F, 1.55F, 0), V(0.82F, 1.55F, 0))
                    skeleton.Chain({"L thigh", "L shin"}, "Hips",
                              {V(0.1F, 0.98F, 0), V(0.1F, 0.53F, -0.04F), V(0.1F, 0.09F, 0)}, 2)
                    skeleton.Add("L foot", "L shin", V(0.1F, 0.09F, 0), V(0.1F, 0.02F, -0.16F))
                    ' Mirror must run after every left-side bone is added; bones added later are
                    ' not copied.
                    skeleton.Mirror("L ")

                Case SkeletonTemplate.Quadruped
                    skeleton.Add("Pelvis", Nothing, V(0, 1.0F, 0.5F), V(0, 1.0F, 0.3F))
                    skeleton.Chain({"Spine", "Chest", "Neck", "Head"}, "Pelvis",
                              {V(0, 1.0F, 0.3F), V(0, 1.05F, -0.2F), V(0, 1.05F, -0.5F), V(0, 1.35F, -0.75F), V(0, 1.3F, -1.05F)})
                    skeleton.Chain({"Tail 1", "Tail 2", "Tail 3"}, "Pelvis",
                              {V(0, 1.0F, 0.5F), V(0, 1.05F, 0.75F), V(0, 1.0F, 1.0F), V(0, 0.9F, 1.2F)}, 3)
                    skeleton.Chain({"L upper front leg", "L lower front leg"}, "Chest",
                              {V(0.2F, 1.0F, -0.45F), V(0.2F, 0.56F, -0.38F), V(0.2F, 0.1F, -0.44F)}, 2)
                    skeleton.Add("L front paw", "L lower front leg", V(0.2F, 0.1F, -0.44F), V(0.2F, 0.02F, -0.54F))
                    skeleton.Chain({"L thigh", "L shin", "L hind foot"}, "Pelvis",
                              {V(0.2F, 0.95F, 0.45F), V(0.2F, 0.62F, 0.3F), V(0.2F, 0.34F, 0.5F), V(0.2F, 0.08F, 0.47F)}, 3)
                    skeleton.Add("L hind paw", "L hind foot", V(0.2F, 0.08F, 0.47F), V(0.2F, 0.02F, 0.37F))
                    skeleton.Mirror("L ")

                Case SkeletonTemplate.Bird
                    skeleton.Add("Pelvis", Nothing, V(0, 0.6F, 0.1F), V(0, 0.65F, -0.05F))
                    skeleton.Chain({"Body", "Neck 1", "Neck 2", "Head"}, "Pelvis",
                              {V(0, 0.65F, -0.05F), V(0, 0.75F, -0.25F), V(0, 0.92F, -0.32F), V(0, 1.05F, -0.33F), V(0, 1.08F, -0.48F)}, 3)
                    skeleton.Chain({"Tail 1", "Tail 2"}, "Pelvis",
                              {V(0, 0.6F, 0.1F), V(0, 0.62F, 0.3F), V(0, 0.6F, 0.5F)})
                    skeleton.Chain({"L upper wing", "L forewing", "L wing tip"}, "Body",
                              {V(0.08F, 0.72F, -0.18F), V(0.35F, 0.76F, -0.14F), V(0.6F, 0.74F, -0.06F), V(0.95F, 0.72F, 0.05F)}, 3)
                    skeleton.Chain({"L thigh", "L shank", "L tarsus"}, "Pelvis",
                              {V(0.08F, 0.58F, 0.05F), V(0.09F, 0.42F, -0.06F), V(0.09F, 0.2F, 0.04F), V(0.09F, 0.04F, -0.01F)}, 3)
                    skeleton.Add("L foot", "L tarsus", V(0.09F, 0.04F, -0.01F), V(0.09F, 0.01F, -0.12F))
                    skeleton.Mirror("L ")

                Case SkeletonTemplate.Fish
                    skeleton.Add("Head", Nothing, V(0, 0.5F, -0.3F), V(0, 0.5F, -0.6F))
                    skeleton.Chain({"Body 1", "Body 2", "Body 3", "Body 4", "Tail fin"}, "Head",
                              {V(0, 0.5F, -0.3F), V(0, 0.5F, -0.05F), V(0, 0.5F, 0.2F), V(0, 0.5F, 0.42F), V(0, 0.5F, 0.6F), V(0, 0.5F, 0.8F)}, 5)
                    skeleton.Add("Dorsal fin", "Body 1", V(0, 0.58F, -0.15F), V(0, 0.75F, 0))
                    skeleton.Chain({"L pectoral fin", "L pectoral tip"}, "Head",
                              {V(0.08F, 0.45F, -0.32F), V(0.2F, 0.4F, -0.24F), V(0.3F, 0.37F, -0.15F)}, 2)
                    skeleton.Mirror("L ")

                Case SkeletonTemplate.Snake
                    ' A long swaying spine ending in the head; IK over the last eight bones.
                    Dim boneNames = Enumerable.Range(1, 11).Select(Function(i) $"Body {i}").ToList()
                    boneNames.Add("Head")
                    ' There are 13 points for 12 bones. z runs from 1.8 down to -1.8, so the head
                    ' ends at the front, and the body sways sideways with an amplitude of 0.12.
                    Dim points = Enumerable.Range(0, 13).
                        Select(Function(i) V(0.12F * MathF.Sin(i * 0.9F), 0.05F, 1.8F - i * 0.3F)).ToArray()
                    skeleton.Chain(boneNames.ToArray(), Nothing, points, 8)

                Case SkeletonTemplate.Spider
                    ' Eight legs radiate from the body: one four-segment leg
                    ' per angle -50/-18/14/46 degrees from the sideways (+x)
                    ' axis; Mirror makes the other side.
                    skeleton.Add("Abdomen", Nothing, V(0, 0.45F, 0.05F), V(0, 0.5F, 0.45F))
                    skeleton.Add("Body", "Abdomen", V(0, 0.45F, 0.05F), V(0, 0.45F, -0.2F))
                    skeleton.Chain({"L fang"}, "Body", {V(0.03F, 0.42F, -0.2F), V(0.04F, 0.33F, -0.27F)})
                    Dim angles As Single() = {-50.0F, -18.0F, 14.0F, 46.0F}
                    For i As Integer = 0 To 3
                        Dim angle As Single = angles(i) * MathF.PI / 180.0F
                        ' -z is the front, so negative angles point forward. For example, -50°
                        ' gives dir ≈ (0.64, 0, -0.77), which makes leg 1 the front leg.
                        Dim dir As Vector3 = New Vector3(MathF.Cos(angle), 0.0F, MathF.Sin(angle))
                        Dim root = V(0, 0.45F, -0.08F) + dir * 0.12F
                        ' IK 3 on the tarsus covers femur, tibia and tarsus, so the coxa stays FK.
                        ' Each tip ends at y = 0.45 - 0.44 = 0.01.
                        skeleton.Chain({$"L leg {i + 1} coxa", $"L leg {i + 1} femur",
                                   $"L leg {i + 1} tibia", $"L leg {i + 1} tarsus"}, "Body",
                                  {root, root + dir * 0.12F + V(0, 0.08F, 0),
                                   root + dir * 0.42F + V(0, 0.28F, 0),
                                   root + dir * 0.72F + V(0, -0.1F, 0),
                                   root + dir * 0.86F + V(0, -0.44F, 0)}, 3)
                    Next
                    skeleton.Mirror("L ")

                Case SkeletonTemplate.Insect
                    skeleton.Add("Thorax", Nothing, V(0, 0.3F, 0.08F), V(0, 0.3F, -0.12F))
                    skeleton.Chain({"Neck", "Head"}, "Thorax",
                              {V(0, 0.3F, -0.12F), V(0, 0.31F, -0.16F), V(0, 0.32F, -0.3F)})
                    skeleton.Chain({"Abdomen 1", "Abdomen 2"}, "Thorax",
                              {V(0, 0.3F, 0.08F), V(0, 0.31F, 0.3F), V(0, 0.27F, 0.55F)})
                    skeleton.Chain({"L antenna 1", "L antenna 2"}, "Head",
                              {V(0.03F, 0.36F, -0.27F), V(0.1F, 0.45F, -0.4F), V(0.18F, 0.48F, -0.58F)}, 2)
                    skeleton.Chain({"L wing 1", "L wing 2"}, "Thorax",
                              {V(0.04F, 0.36F, -0.02F), V(0.25F, 0.4F, 0.1F), V(0.45F, 0.42F, 0.25F)})
                    ' One three-segment leg per angle -45/0/45 degrees from the
                    ' sideways (+x) axis: the middle leg points straight out,
                    ' the end legs spread fore and aft.
                    Dim angles As Single() = {-45.0F, 0.0F, 45.0F}
                    For i As Integer = 0 To 2
                        Dim angle As Single = angles(i) * MathF.PI / 180.0F
                        Dim dir As Vector3 = New Vector3(MathF.Cos(angle), 0.0F, MathF.Sin(angle))
                        ' The leg roots step back along z: -0.09, -0.02 and 0.05 for legs 1 to 3.
                        ' The tips end at y = 0.27 - 0.27 = 0.
                        Dim root = V(0.05F, 0.27F, -0.02F + i * 0.07F - 0.07F)
                        skeleton.Chain({$"L leg {i + 1} femur", $"L leg {i + 1} tibia",
                                   $"L leg {i + 1} tarsus"}, "Thorax",
                                  {root, root + dir * 0.22F + V(0, 0.12F, 0),
                                   root + dir * 0.42F + V(0, -0.12F, 0),
                                   root + dir * 0.52F + V(0, -0.27F, 0)}, 3)
                    Next
                    skeleton.Mirror("L ")

                Case Else ' Tentacle
                    Dim boneNames = Enumerable.Range(1, 10).Select(Function(i) $"Segment {i}").ToArray()
                    ' y rises 0.15 per joint up to 1.5, while z = -0.005·i² curls the tip 0.5
                    ' toward the front.
                    Dim points = Enumerable.Range(0, 11).
                        Select(Function(i) V(0.08F * MathF.Sin(i * 0.5F), i * 0.15F, -0.05F * i * i / 10.0F)).ToArray()
                    skeleton.Chain(boneNames, Nothing, points, 10)
            End Select
            Return skeleton
        End Function

        ''' <summary>Bone placement: local +y runs head→tail, local x is
        ''' perpendicular to the bone and world z (world x for a bone along
        ''' z), and the frame sits at the bone's head.</summary>
        Public Function Placement(head As Vector3, tail As Vector3) As Matrix4x4
            Dim y = Vector3.Normalize(tail - head)
            Dim x = Vector3.Cross(y, Vector3.UnitZ)
            ' y has unit length, so the squared length of the cross product is sin² of the angle
            ' to world z. Below 1e-6 the bone lies within about 0.001 rad of z, and world x is
            ' used instead.
            If x.LengthSquared() < 0.000001F Then x = Vector3.Cross(y, Vector3.UnitX)
            x = Vector3.Normalize(x)
            Dim z = Vector3.Cross(x, y)
            ' The first three rows are the x, y and z axes and the fourth is the translation,
            ' matching the row-vector convention.
            Return New Matrix4x4(x.X, x.Y, x.Z, 0, y.X, y.Y, y.Z, 0, z.X, z.Y, z.Z, 0,
                                 head.X, head.Y, head.Z, 1)
        End Function

        ''' <summary>Build a root node carrying the template rig, ready to add
        ''' to the scene. Each IK chain gets a target node at its end and,
        ''' where the chain is bent, a pole node on its bend side.</summary>
        Public Function Build(template As SkeletonTemplate) As SceneNode
            Dim skeleton = Define(template)
            Dim root As New SceneNode(Names(CInt(template)) & " rig")
            ' Entries are keyed by bone name. A repeated name within one rig would overwrite its
            ' entry, and later children would attach to the later bone.
            Dim worlds As New Dictionary(Of String, (node As SceneNode, srcWorld As Matrix4x4))(StringComparer.Ordinal)
            For Each b In skeleton.Bones
                Dim node As New SceneNode(b.Name) With {
                    .Kind = SceneNode.SceneNodeKind.Bone,
                    .BoneLength = MathF.Max(Vector3.Distance(b.Head, b.Tail), 0.001F)}
                Dim srcWorld = Placement(b.Head, b.Tail)
                ' Parents must be built before their children, because worlds(b.Parent) throws for
                ' a name not yet added. Define always lists a parent before its children, and
                ' Mirror appends in the same order.
                Dim parent = If(b.Parent Is Nothing, (node:=root, srcWorld:=Matrix4x4.Identity), worlds(b.Parent))
                Dim inv As Matrix4x4
                Matrix4x4.Invert(parent.srcWorld, inv)
                Dim err As String = Nothing
                ' System.Numerics multiplies row vectors, so world = local * parentWorld, and the
                ' local matrix is srcWorld times the inverse of the parent's matrix. For a root
                ' bone the parent is the identity, so local equals world.
                If Not node.Transform.TrySetMatrix(srcWorld * inv, err, False) Then Throw New InvalidOperationException($"{b.Name}: {err}")
                parent.node.Children.Add(node)
                worlds(b.Name) = (node, srcWorld)

                If b.IkChain > 0 Then
                    Dim target As New SceneNode(b.Name & " target")
                    ' The target starts at this bone's tail, which is the chain's end in the rest
                    ' pose.
                    target.Transform.Position = b.Tail
                    ' Targets and poles are children of the root rather than of the bone, so
                    ' posing the chain does not move them.
                    root.Children.Add(target)
                    node.IkTarget = target.NodeId
                    node.IkChain = b.IkChain
                    ' A pole only where the chain is bent.
                    Dim pole = PoleOf(skeleton, b)
                    If pole.HasValue Then
                        Dim poleNode As New SceneNode(b.Name & " pole")
                        poleNode.Transform.Position = pole.Value
                        root.Children.Add(poleNode)
                        node.Rig = New NodeRig(poleNode.NodeId, False, False, Nothing, Nothing, Nothing)
                    End If
                End If
            Next
            Return root
        End Function

        ''' <summary>The pole for an IK chain of two or three bones: the inner
        ''' joints' offsets from the start→end axis give the bend direction,
        ''' and the pole sits half the chain's length from the middle joint
        ''' along it. Nothing for a straight chain.</summary>
        Private Function PoleOf(skeleton As Rig, last As BoneSpec) As Vector3?
            ' Single-bone chains get no pole, and neither do chains longer than three (snake, fish
            ' body, tentacle).
            If last.IkChain < 2 OrElse last.IkChain > 3 Then Return Nothing
            ' The points are collected tip first: the last bone's tail and head, then one head per
            ' ancestor. They are reversed below to run root to tip, giving IkChain + 1 points.
            Dim points As New List(Of Vector3)({last.Tail, last.Head})
            Dim cur = last
            For i As Integer = 2 To last.IkChain
                ' A chain longer than the bone's ancestry gets no pole.
                Dim pn = cur.Parent : If pn Is Nothing Then Return Nothing
                cur = skeleton.Bones.First(Function(b As BoneSpec) b.Name = pn)
                points.Add(cur.Head)
            Next
            points.Reverse()
            Dim rootP = points(0), axis As Vector3 = points(points.Count - 1) - rootP
            Dim chainLength As Single = 0
            For i = 0 To points.Count - 2
                chainLength += Vector3.Distance(points(i), points(i + 1))
            Next
            If axis.LengthSquared() < 0.0000000001F Then Return Nothing
            axis = Vector3.Normalize(axis)
            Dim bend As New Vector3
            For i = 1 To points.Count - 2
                Dim off = points(i) - rootP
                bend += off - axis * Vector3.Dot(off, axis)
            Next
            ' The test is relative: a bend under 0.1% of the chain length counts as straight at
            ' any rig scale.
            If bend.Length() < 0.001F * chainLength Then Return Nothing
            ' Count \ 2 picks the elbow or knee when there are three points, and the second inner
            ' joint when there are four.
            Dim mid As Vector3 = points(points.Count \ 2)
            ' Example, the human arm: the chain is about 0.55 long, and the elbow's offset from
            ' the shoulder→wrist axis points mostly along +z. The pole therefore lands about 0.27
            ' behind the elbow.
            Return mid + Vector3.Normalize(bend) * (0.5F * chainLength)
        End Function

        ''' <summary>Body part classes that set the shape and size of the
        ''' primitives built by BuildBody.</summary>
        Private Enum PartKind
            Limb     ' arms, legs
            Torso    ' hips, pelvis, spine, chest, thorax, abdomen
            Head     ' head
            Neck     ' neck
            [End]    ' hands, feet, paws
            Thin     ' fins, fangs, antennae, wings
            Segment  ' body/tail segments
        End Enum

        Private Function KindOf(name As String) As PartKind
            Dim n = name.ToLowerInvariant()
            ' This is a plain substring match on the lowercased name, so the order of the checks
            ' decides the kind. "Tail fin" is Thin because "fin" is tested before "tail", "L hind
            ' foot" is End, and any name containing "head" is Head.
            Dim words = Function(w As String()) w.Any(Function(x) n.Contains(x))
            If words({"head"}) Then Return PartKind.Head
            If words({"neck"}) Then Return PartKind.Neck
            If words({"hips", "pelvis", "spine", "chest", "thorax", "abdomen"}) Then Return PartKind.Torso
            If words({"hand", "foot", "paw"}) Then Return PartKind.End
            If words({"fin", "wing", "fang", "antenna"}) Then Return PartKind.Thin
            If words({"body", "tail", "segment"}) Then Return PartKind.Segment
            Return PartKind.Limb
        End Function

        ''' <summary>Body parts for a posed skeleton: one primitive per bone,
        ''' centred on the bone and oriented along it. Torso and head are
        ''' ellipsoids, the rest round cones; sizes scale with each bone's
        ''' length and with the overall extent of the skeleton.</summary>
        Public Function BuildBody(bones As IList(Of (name As String, srcWorld As Matrix4x4, boneLength As Single))) As List(Of SceneNode)
            Dim parts As New List(Of SceneNode)()
            ' With no bones, an empty list is returned before min and max are used.
            If bones.Count = 0 Then Return parts

            ' The skeleton's extent in the given pose scales the torso and
            ' neck sizes and caps the limb radii.
            Dim min As New Vector3(Single.MaxValue), max As New Vector3(Single.MinValue)
            For Each b In bones
                ' The tail is the point at boneLength along local +y, matching the frame built by
                ' Placement.
                Dim head = b.srcWorld.Translation,
                    tail = Vector3.Transform(New Vector3(0, b.boneLength, 0), b.srcWorld)
                min = Vector3.Min(min, Vector3.Min(head, tail))
                max = Vector3.Max(max, Vector3.Max(head, tail))
            Next
            Dim span = max - min
            ' The extent is the diagonal of the pose's bounding box. The human template at rest
            ' spans about (1.64, 1.9, 0.21), which gives about 2.52.
            Dim dimension = MathF.Max(span.Length(), 0.001F)
            Dim material As New SurfaceMaterial(New Vector3(0.86F, 0.72F, 0.62F), 0, 0.55F, 0, TextureMapping.Triplanar, 1, 1, Nothing, 0, 1.5F, 0.05F, 0.5F, Nothing, Nothing, 0)
            For Each b In bones
                Dim boneLen = MathF.Max(b.boneLength, 0.0001F)
                Dim part As New SceneNode(b.name & " body") With {.Material = material}
                Select Case KindOf(b.name)
                    Case PartKind.Torso
                        part.Primitive = SceneNode.PrimitiveType.EllipsoidBound
                        ' The middle value follows the bone length but never drops below 5% of the
                        ' extent. For example, a 0.1 spine bone in a 2.52 rig gets max(0.06,
                        ' 0.126) = 0.126.
                        part.PrimitiveParameters = {0.085F * dimension, MathF.Max(0.6F * boneLen, 0.05F * dimension), 0.06F * dimension}
                    Case PartKind.Head
                        part.Primitive = SceneNode.PrimitiveType.EllipsoidBound
                        part.PrimitiveParameters = {0.43F * boneLen, 0.55F * boneLen, 0.45F * boneLen}
                    Case Else
                        Dim rRoot As Single, rTip As Single
                        Select Case KindOf(b.name)
                            Case PartKind.Neck : rRoot = 0.026F * dimension : rTip = rRoot
                            Case PartKind.End : rRoot = 0.25F * boneLen : rTip = 0.2F * boneLen
                            Case PartKind.Thin : rRoot = 0.09F * boneLen : rTip = 0.05F * boneLen
                            Case PartKind.Segment : rRoot = 0.28F * boneLen : rTip = 0.25F * boneLen
                            ' Radii scale with the bone but are capped at 5% and 4% of the extent.
                            ' A 1.0 leg bone in a 2.52 rig gets a root radius of min(0.17, 0.126)
                            ' = 0.126.
                            Case Else : rRoot = MathF.Min(0.17F * boneLen, 0.05F * dimension) : rTip = MathF.Min(0.12F * boneLen, 0.04F * dimension)
                        End Select
                        part.Primitive = SceneNode.PrimitiveType.RoundCone
                        ' The first value is half the bone length, and both radii are floored at
                        ' 0.0005.
                        part.PrimitiveParameters = {0.5F * boneLen, MathF.Max(rRoot, 0.0005F), MathF.Max(rTip, 0.0005F)}
                End Select
                ' Local frame: centered mid-length; y = the bone axis.
                Dim refused As String = Nothing
                ' The translation comes before the bone frame (row vectors), so the shift runs
                ' along the bone's own axis to its midpoint.
                part.Transform.TrySetMatrix(Matrix4x4.CreateTranslation(0, 0.5F * boneLen, 0) * b.srcWorld, refused, False)
                parts.Add(part)
            Next
            Return parts
        End Function

    End Module

End Namespace
