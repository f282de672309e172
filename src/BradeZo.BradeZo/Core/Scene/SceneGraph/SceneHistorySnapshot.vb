' Turns a list of scene root nodes into a byte image and rebuilds fresh node trees from it.
' Capture validates the roots, then writes a root count followed by each node depth-first, parent
' before children, with every field in a fixed order and no field tags or format marker. ReadNode
' consumes the same fields in the same order, so any change to WriteNode, WriteSlotMaterial or
' WriteVector must be mirrored field for field in the readers, or every later byte is misread.
' Matches compares two images byte for byte, and RetainedBytes derives a size figure from the
' payload length.
Imports System.IO
Imports System.Linq
Imports System.Numerics
Imports System.Text

Namespace Core.Scene.SceneGraph

    ''' <summary>Deterministic immutable scene-tree image used for undo/redo retention.</summary>
    Public NotInheritable Class SceneHistorySnapshot

        ''' <summary>
        ''' The serialized tree. It is private, is only assigned in the constructor, and Restore
        ''' opens it read-only, so a snapshot's bytes stay as captured.
        ''' </summary>
        Private ReadOnly _payload As Byte()

        ''' <summary>
        ''' Private, so Capture is the only way to build a snapshot and every payload comes from
        ''' WriteNode.
        ''' </summary>
        Private Sub New(payload As Byte())
            _payload = payload
        End Sub

        Public ReadOnly Property RetainedBytes As Long
            Get
                ' Rounds the payload length up to a multiple of 8 by adding 7 and clearing the low
                ' three bits, then adds a fixed 128. For example, 13 bytes gives 20 And Not 7 =
                ' 16, plus 128 = 144. A 16-byte payload stays 16 and gives 144 too.
                Return ((CLng(_payload.Length) + 7L) And (Not 7L)) + 128L
            End Get
        End Property

        Public Shared Function Capture(roots As IEnumerable(Of SceneNode)) As SceneHistorySnapshot
            ' Materializes the sequence once, so validation and writing see the same roots and the
            ' enumerable is not run twice.
            Dim rootArray = roots.ToArray()
            ' Runs before any bytes are written, so a tree that fails validation yields no
            ' snapshot.
            SceneCompiler.ValidateTree(rootArray)
            Using stream = New MemoryStream()
                ' leaveOpen keeps the MemoryStream usable after the writer is disposed. Disposing
                ' the writer flushes it, which is why ToArray is called only after this inner
                ' Using ends.
                Using writer = New BinaryWriter(stream, Encoding.UTF8, leaveOpen:=True)
                    ' The root count comes first, and Restore reads it as the loop bound. An empty
                    ' root list writes 0 and restores to an empty list.
                    writer.Write(rootArray.Length)
                    For Each root In rootArray
                        WriteNode(writer, root)
                    Next
                End Using
                Return New SceneHistorySnapshot(stream.ToArray())
            End Using
        End Function

        Public Function Matches(other As SceneHistorySnapshot) As Boolean
            ' A Nothing argument gives False rather than an exception. Because WriteSingle folds
            ' negative zero into positive zero, two trees whose values differ only in the sign of
            ' a zero still compare equal.
            Return other IsNot Nothing AndAlso _payload.AsSpan().SequenceEqual(other._payload.AsSpan())
        End Function

        Public Function Restore() As List(Of SceneNode)
            ' Each call decodes the payload again into newly constructed nodes, so repeated
            ' restores return independent trees and never share nodes with the snapshot.
            Using stream = New MemoryStream(_payload, writable:=False)
                Using reader = New BinaryReader(stream)
                    Dim roots As New List(Of SceneNode)()
                    ' The upper bound is evaluated once, before the first iteration, so the count
                    ' is read exactly once. A count of 0 skips the loop.
                    For index = 1 To reader.ReadInt32()
                        roots.Add(ReadNode(reader))
                    Next
                    Return roots
                End Using
            End Using
        End Function

        Private Shared Sub WriteNode(writer As BinaryWriter, node As SceneNode)
            ' The NodeId is written as its 16 raw bytes. The name length is -1 for Nothing, so a
            ' null name and an empty name (length 0) stay distinct after a round trip.
            writer.Write(node.NodeId.ToByteArray()) : writer.Write(If(node.Name Is Nothing, -1, node.Name.Length))
            If node.Name IsNot Nothing Then
                For Each character In node.Name
                    ' Each Char is written as its raw UTF-16 code unit rather than through the
                    ' UTF-8 string writer. This way every code unit, including an unpaired
                    ' surrogate, comes back unchanged.
                    writer.Write(Convert.ToUInt16(character))
                Next
            End If
            ' Enum and step values are written as single bytes, so each must lie in 0 to 255 or
            ' CByte throws an OverflowException. The order here must match the object initializer
            ' in ReadNode exactly.
            writer.Write(node.IsVisible) : writer.Write(CByte(node.Kind)) : writer.Write(CByte(node.CsgOperation)) : WriteSingle(writer, node.CsgBlendRadius) : writer.Write(CByte(node.Primitive)) : writer.Write(CByte(node.BooleanOperation)) : WriteSingle(writer, node.SmoothingRadius) : WriteSingle(writer, node.SelfSmoothRadius) : writer.Write(CByte(node.SelfFieldModeValue)) : writer.Write(node.OnionLayerCount) : WriteSingle(writer, node.OnionLayerSpacing) : WriteSingle(writer, node.RevolutionAngleDegrees) : WriteVector(writer, node.Elongation) : writer.Write(CByte(node.SmoothingShape)) : writer.Write(CByte(node.SmoothingSteps)) : writer.Write(CByte(node.CsgBlendShape)) : writer.Write(CByte(node.CsgBlendSteps)) : WriteSingle(writer, node.EdgeSoftness) : WriteSingle(writer, node.CsgEdgeSoftness)
            ' No count is written. ReadNode reads exactly PrimitiveDeformation.ValueCount singles,
            ' so ToArray must return that many.
            For Each value In node.Deformation.ToArray() : WriteSingle(writer, value) : Next
            writer.Write(CByte(node.Extruder)) : WriteVector(writer, node.Material.Color) : WriteSingle(writer, node.Material.Metallic) : WriteSingle(writer, node.Material.Roughness) : WriteSingle(writer, node.Material.Emission) : writer.Write(CByte(node.Material.Mapping)) : WriteSingle(writer, node.Material.Tiling) : WriteSingle(writer, node.Material.NormalStrength)
            ' Map paths use BinaryWriter's length-prefixed UTF-8 strings. There is no count, and
            ' the reader reads SurfaceMaterial.SlotCount strings, so Maps must return that many
            ' non-null paths, because Write(String) rejects Nothing.
            For Each path In node.Material.Maps() : writer.Write(path) : Next
            ' The material tail is written in the order of SurfaceMaterial's constructor arguments
            ' that follow the map array in ReadNode: four singles, the UvScale pair, the UvOffset
            ' pair, and the rotation.
            WriteSingle(writer, node.Material.Transmission) : WriteSingle(writer, node.Material.RefractiveIndex) : WriteSingle(writer, node.Material.HeightAmount) : WriteSingle(writer, node.Material.HeightMid) : WriteSingle(writer, node.Material.UvScale.X) : WriteSingle(writer, node.Material.UvScale.Y) : WriteSingle(writer, node.Material.UvOffset.X) : WriteSingle(writer, node.Material.UvOffset.Y) : WriteSingle(writer, node.Material.UvRotation) : writer.Write(CByte(node.SmoothingMaterialBlend)) : WriteSingle(writer, node.SmoothingMaterialWidth) : writer.Write(CByte(node.CsgMaterialBlend)) : WriteSingle(writer, node.CsgMaterialWidth) : WriteSingle(writer, node.TimelineLength) : writer.Write(node.TimelineFps) : writer.Write(node.TimelineLoop) : WriteSingle(writer, node.BoneLength) : writer.Write(node.IkTarget.ToByteArray()) : writer.Write(CByte(node.IkChain)) : writer.Write(node.SkinRoot.ToByteArray()) : WriteSingle(writer, node.SkinSharpness) : writer.Write(CByte(node.SkinDepth))
            ' Each array is preceded by its Int32 length. Each strip writes Clip, four singles and
            ' two further fields, which ReadNode reads back as an Int32, four singles and two
            ' Booleans.
            writer.Write(node.MeshSource) : writer.Write(node.MeshJoints.Length) : For Each joint In node.MeshJoints : writer.Write(joint.ToByteArray()) : Next : WriteSingle(writer, node.MeshSmoothAngle) : writer.Write(node.MeshClips.Length) : For Each c In node.MeshClips : writer.Write(c.Name) : writer.Write(c.Source) : Next : writer.Write(node.MeshStrips.Length) : For Each s In node.MeshStrips : writer.Write(s.Clip) : WriteSingle(writer, s.Start) : WriteSingle(writer, s.Length) : WriteSingle(writer, s.Trim) : WriteSingle(writer, s.Speed) : writer.Write(s.Repeats) : writer.Write(s.InPlace) : Next
            writer.Write(node.MeshMaterials.Length)
            For Each entry In node.MeshMaterials
                ' A presence flag per slot lets Nothing entries survive. The array length and the
                ' positions of the empty slots are restored as they were.
                writer.Write(entry IsNot Nothing)
                If entry IsNot Nothing Then WriteSlotMaterial(writer, entry)
            Next
            ' Rig fields are written flat, then the constraint count and, for each constraint, its
            ' kind byte, target Guid and influence.
            Dim rig = node.Rig : writer.Write(rig.IkPole.ToByteArray()) : writer.Write(rig.IkOrient) : writer.Write(rig.Limited) : WriteVector(writer, rig.LimitMin) : WriteVector(writer, rig.LimitMax) : Dim constraints = rig.Constraints() : writer.Write(constraints.Length) : For Each c In constraints : writer.Write(CByte(c.Kind)) : writer.Write(c.Target.ToByteArray()) : WriteSingle(writer, c.Influence) : Next
            ' The channels are written in enum order 0, 1 and 2. ReadNode fills three lists in the
            ' same order and passes them positionally to NodeAnimation.FromChannels.
            For channelValue = 0 To 2 : Dim channel = node.Animation.Keys(CType(channelValue, AnimationChannel)) : writer.Write(channel.Length) : For Each key In channel : WriteSingle(writer, key.Time) : WriteVector(writer, key.Value) : writer.Write(CByte(key.Ease)) : Next : Next
            ' A missing dolly is written exactly like a dolly with no points: a count of 0 and
            ' nothing else.
            Dim points = If(node.Dolly Is Nothing, Array.Empty(Of Vector3)(), node.Dolly.Points()) : writer.Write(points.Length) : For Each point In points : WriteVector(writer, point) : Next
            If points.Length > 0 Then
                ' Times and Holds are written back to back with no counts of their own. ReadNode
                ' reads as many of each as there are points, so both must have exactly
                ' Points().Length entries.
                For Each value In node.Dolly.Times().Concat(node.Dolly.Holds()) : WriteSingle(writer, value) : Next
                writer.Write(CByte(node.Dolly.Ease))
            End If
            ' The ObjectValues count is a single byte, so at most 255 values can be written.
            ' Nothing and an empty array both write 0, and ReadNode then leaves ObjectValues
            ' unassigned.
            Dim objectValues = If(node.ObjectValues, Array.Empty(Of Single)()) : writer.Write(CByte(objectValues.Length)) : For Each value In objectValues : WriteSingle(writer, value) : Next : writer.Write(node.PrimitiveParameters.Length) : For Each value In node.PrimitiveParameters : WriteSingle(writer, value) : Next
            ' Children are written after all of the parent's own fields, and each child's count is
            ' followed by the recursive records, so the tree is laid out in pre-order.
            WriteVector(writer, node.Transform.Position) : WriteVector(writer, node.Transform.RotationEulerDegrees) : WriteVector(writer, node.Transform.Scale) : WriteVector(writer, node.Transform.Pivot) : WriteVector(writer, node.Transform.Shear) : writer.Write(node.Children.Count) : For Each child In node.Children : WriteNode(writer, child) : Next
        End Sub

        Private Shared Function ReadNode(reader As BinaryReader) As SceneNode
            ' A name length of -1 leaves the name as Nothing. Any length of 0 or more builds a
            ' string, possibly empty.
            Dim nodeId = New Guid(reader.ReadBytes(16)) : Dim nameLength = reader.ReadInt32() : Dim name As String = Nothing
            If nameLength >= 0 Then
                ' VB array bounds are upper indices, so this allocates nameLength characters. For
                ' 0 it allocates an empty array, which gives an empty string.
                Dim characters = New Char(nameLength - 1) {}
                For index = 0 To characters.Length - 1 : characters(index) = ChrW(reader.ReadUInt16()) : Next
                name = New String(characters)
            End If
            ' The initializer's members are evaluated in the order listed, and each argument list
            ' is evaluated left to right, so the reads consume bytes in the same sequence
            ' WriteNode wrote them.
            Dim node = New SceneNode(name) With {.IsVisible = reader.ReadBoolean(), .Kind = CType(reader.ReadByte(), SceneNode.SceneNodeKind), .CsgOperation = CType(reader.ReadByte(), SceneNode.BooleanMode), .CsgBlendRadius = reader.ReadSingle(), .Primitive = CType(reader.ReadByte(), SceneNode.PrimitiveType), .BooleanOperation = CType(reader.ReadByte(), SceneNode.BooleanMode), .SmoothingRadius = reader.ReadSingle(), .SelfSmoothRadius = reader.ReadSingle(), .SelfFieldModeValue = CType(reader.ReadByte(), SceneNode.SelfFieldMode), .OnionLayerCount = reader.ReadInt32(), .OnionLayerSpacing = reader.ReadSingle(), .RevolutionAngleDegrees = reader.ReadSingle(), .Elongation = ReadVector(reader), .SmoothingShape = CType(reader.ReadByte(), SceneNode.BlendShape), .SmoothingSteps = reader.ReadByte(), .CsgBlendShape = CType(reader.ReadByte(), SceneNode.BlendShape), .CsgBlendSteps = reader.ReadByte(), .EdgeSoftness = reader.ReadSingle(), .CsgEdgeSoftness = reader.ReadSingle(), .Deformation = PrimitiveDeformation.FromArray(Enumerable.Range(0, PrimitiveDeformation.ValueCount).[Select](Function(i) reader.ReadSingle()).ToArray()), .Extruder = reader.ReadByte(), .Material = New SurfaceMaterial(ReadVector(reader), reader.ReadSingle(), reader.ReadSingle(), reader.ReadSingle(), CType(reader.ReadByte(), TextureMapping), reader.ReadSingle(), reader.ReadSingle(), Enumerable.Range(0, SurfaceMaterial.SlotCount).[Select](Function(i) reader.ReadString()).ToArray(), reader.ReadSingle(), reader.ReadSingle(), reader.ReadSingle(), reader.ReadSingle(), New Vector2(reader.ReadSingle(), reader.ReadSingle()), New Vector2(reader.ReadSingle(), reader.ReadSingle()), reader.ReadSingle()), .SmoothingMaterialBlend = CType(reader.ReadByte(), SceneNode.MaterialBlend), .SmoothingMaterialWidth = reader.ReadSingle(), .CsgMaterialBlend = CType(reader.ReadByte(), SceneNode.MaterialBlend), .CsgMaterialWidth = reader.ReadSingle(), .TimelineLength = reader.ReadSingle(), .TimelineFps = reader.ReadInt32(), .TimelineLoop = reader.ReadBoolean(), .BoneLength = reader.ReadSingle(), .IkTarget = New Guid(reader.ReadBytes(16)), .IkChain = reader.ReadByte(), .SkinRoot = New Guid(reader.ReadBytes(16)), .SkinSharpness = reader.ReadSingle(), .SkinDepth = reader.ReadByte()}
            ' Every "count - 1" array bound turns a stored count of 0 into an empty array, not
            ' Nothing.
            node.MeshSource = reader.ReadString() : node.MeshJoints = Enumerable.Range(0, reader.ReadInt32()).[Select](Function(unused) New Guid(reader.ReadBytes(16))).ToArray() : node.MeshSmoothAngle = reader.ReadSingle() : node.MeshClips = Enumerable.Range(0, reader.ReadInt32()).[Select](Function(unused) New AnimationClip(reader.ReadString(), reader.ReadString())).ToArray() : Dim strips = New ClipStrip(reader.ReadInt32() - 1) {}
            For index = 0 To strips.Length - 1 : strips(index) = New ClipStrip(reader.ReadInt32(), reader.ReadSingle(), reader.ReadSingle(), reader.ReadSingle(), reader.ReadSingle(), reader.ReadBoolean(), reader.ReadBoolean()) : Next : node.MeshStrips = strips
            Dim materials = New SurfaceMaterial(reader.ReadInt32() - 1) {}
            For index = 0 To materials.Length - 1
                If reader.ReadBoolean() Then materials(index) = ReadSlotMaterial(reader)
            Next
            ' The rig values are read into locals first, because NodeRig takes them together with
            ' the constraint list, and that list can only be filled after them.
            node.MeshMaterials = materials : Dim rigPole = New Guid(reader.ReadBytes(16)) : Dim rigOrient = reader.ReadBoolean() : Dim rigLimited = reader.ReadBoolean() : Dim rigMinimum = ReadVector(reader) : Dim rigMaximum = ReadVector(reader) : Dim constraintList = New List(Of NodeConstraint)()
            For loop1 = 1 To reader.ReadInt32()
                constraintList.Add(New NodeConstraint(CType(reader.ReadByte(), ConstraintKind), New Guid(reader.ReadBytes(16)), reader.ReadSingle()))
            Next
            node.Rig = New NodeRig(rigPole, rigOrient, rigLimited, rigMinimum, rigMaximum, constraintList) : Dim keys = {New List(Of Keyframe)(), New List(Of Keyframe)(), New List(Of Keyframe)()}
            For channelIndex = 0 To keys.Length - 1
                For loop1 = 1 To reader.ReadInt32()
                    keys(channelIndex).Add(New Keyframe(reader.ReadSingle(), ReadVector(reader), CType(reader.ReadByte(), KeyEase)))
                Next
            Next
            ' A point count of 0 skips the times, holds and ease that follow, matching the writer.
            ' In that case Dolly keeps whatever value the new node already had.
            node.Animation = NodeAnimation.FromChannels(keys(0), keys(1), keys(2)) : Dim pointCount = reader.ReadInt32() : Dim dollyPoints = New Vector3(pointCount - 1) {}
            For index = 0 To dollyPoints.Length - 1 : dollyPoints(index) = ReadVector(reader) : Next
            If dollyPoints.Length > 0 Then
                Dim dollyTimes = Enumerable.Range(0, dollyPoints.Length).[Select](Function(i) reader.ReadSingle()).ToArray()
                Dim dollyHolds = Enumerable.Range(0, dollyPoints.Length).[Select](Function(i) reader.ReadSingle()).ToArray()
                node.Dolly = New CameraDolly(dollyPoints, dollyTimes, dollyHolds, CType(reader.ReadByte(), KeyEase))
            End If
            ' The count is a single byte, matching the CByte written at capture.
            Dim values = New Single(reader.ReadByte() - 1) {} : For index = 0 To values.Length - 1 : values(index) = reader.ReadSingle() : Next
            If values.Length > 0 Then node.ObjectValues = values
            ' This gives the restored node the NodeId read at the start of its record, so it keeps
            ' the identity it had when the snapshot was captured.
            node.SetNodeIdForClone(nodeId) : Dim parameters = New Single(reader.ReadInt32() - 1) {}
            For index = 0 To parameters.Length - 1 : parameters(index) = reader.ReadSingle() : Next
            node.PrimitiveParameters = parameters : node.Transform.Position = ReadVector(reader) : node.Transform.RotationEulerDegrees = ReadVector(reader) : node.Transform.Scale = ReadVector(reader) : node.Transform.Pivot = ReadVector(reader) : node.Transform.Shear = ReadVector(reader)
            ' Children are read recursively in stored order and appended to the node's own
            ' Children collection, rebuilding the same hierarchy.
            For loop1 = 1 To reader.ReadInt32() : node.Children.Add(ReadNode(reader)) : Next : Return node
        End Function

        Private Shared Sub WriteSingle(writer As BinaryWriter, value As Single)
            ' Negative zero compares equal to 0.0F, so it is written as positive zero. This keeps
            ' the bytes for equal trees identical for Matches. NaN fails the comparison and is
            ' written as is.
            writer.Write(If(value = 0.0F, 0.0F, value))
        End Sub

        ''' <summary>
        ''' Writes the same material layout that WriteNode uses for the node's own material.
        ''' ReadSlotMaterial must consume it in the same order.
        ''' </summary>
        Private Shared Sub WriteSlotMaterial(writer As BinaryWriter, material As SurfaceMaterial)
            WriteVector(writer, material.Color) : WriteSingle(writer, material.Metallic) : WriteSingle(writer, material.Roughness) : WriteSingle(writer, material.Emission) : writer.Write(CByte(material.Mapping)) : WriteSingle(writer, material.Tiling) : WriteSingle(writer, material.NormalStrength)
            For Each path In material.Maps() : writer.Write(path) : Next
            WriteSingle(writer, material.Transmission) : WriteSingle(writer, material.RefractiveIndex) : WriteSingle(writer, material.HeightAmount) : WriteSingle(writer, material.HeightMid) : WriteSingle(writer, material.UvScale.X) : WriteSingle(writer, material.UvScale.Y) : WriteSingle(writer, material.UvOffset.X) : WriteSingle(writer, material.UvOffset.Y) : WriteSingle(writer, material.UvRotation)
        End Sub

        Private Shared Function ReadSlotMaterial(reader As BinaryReader) As SurfaceMaterial
            Return New SurfaceMaterial(ReadVector(reader), reader.ReadSingle(), reader.ReadSingle(), reader.ReadSingle(), CType(reader.ReadByte(), TextureMapping), reader.ReadSingle(), reader.ReadSingle(), Enumerable.Range(0, SurfaceMaterial.SlotCount).[Select](Function(i) reader.ReadString()).ToArray(), reader.ReadSingle(), reader.ReadSingle(), reader.ReadSingle(), reader.ReadSingle(), New Vector2(reader.ReadSingle(), reader.ReadSingle()), New Vector2(reader.ReadSingle(), reader.ReadSingle()), reader.ReadSingle())
        End Function

        Private Shared Sub WriteVector(writer As BinaryWriter, value As Vector3)
            ' Components are written X, Y, Z. ReadVector depends on this order.
            WriteSingle(writer, value.X) : WriteSingle(writer, value.Y) : WriteSingle(writer, value.Z)
        End Sub

        Private Shared Function ReadVector(reader As BinaryReader) As Vector3
            Return New Vector3(reader.ReadSingle(), reader.ReadSingle(), reader.ReadSingle())
        End Function

    End Class

End Namespace
