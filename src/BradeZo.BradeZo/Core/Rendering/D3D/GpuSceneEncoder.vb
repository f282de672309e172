' Encode turns a signed-distance scene into flat float arrays for upload, plus a layout object
' filled through its ByRef parameter. A lone SdfKitAdapter primitive is first wrapped into a
' one-instruction CompiledScene. The instructions are then walked once in order. Each instruction
' emits one 320-float row and one 8-float index row. Bone, sweep-segment and sweep-section rows
' are collected separately and appended after all instruction rows, so their row numbers start at
' InstructionCount. Sweep and text targets recorded during the walk fill the per-row outline
' table, and a final pass builds 48-float material rows for primitive ids and loaded meshes,
' sharing one deduplicated texture list.
Imports BradeZo.BradeZo.Core.SDF.Evaluation
Imports BradeZo.BradeZo.Core.SDF.SdfKitIntegration
Imports BradeZo.BradeZo.Utils.Math
Imports BradeZo.BradeZo.Core.Scene.SceneGraph
Imports System.Numerics

Namespace Core.Rendering.D3D

    '''<summary>
    ''' Compiles a scene into GPU uploads: one 320-float row per target pass, the
    ''' CSG operation index and the material table. Knows nothing of D3D; it only
    ''' copies and lays out the compiled scene.
    ''' </summary>
    Friend Module GpuSceneEncoder

        '''<summary>Bytes of floats per target pass (320 floats).</summary>
        Public Const GpuPrimStrideBytes As Integer = 320 * 4
        '''<summary>Operation rows are the boolean opcode plus this base.</summary>
        Public Const OperationTypeBase As Integer = 100

        '''<summary>
        ''' Produces the field uploads for one scene and fills the layout with the
        ''' operation index, the outline tables, the materials and the bounds.
        ''' </summary>
        Public Function Encode(root As SDF.ISdf, Optional ByRef layout As GpuSceneLayout = Nothing) As Single()
            ' The layout is replaced before any early return or throw, so callers never see values
            ' from a previous scene.
            layout = New GpuSceneLayout

            ' A null root yields zero rows and the default layout just created.
            If root Is Nothing Then Return Array.Empty(Of Single)()

            ' Only a CompiledScene or a recognized adapter can be encoded; any other ISdf
            ' implementation ends in the NotSupportedException below.
            Dim compiledRoot = TryCast(root, CompiledScene)
            If compiledRoot Is Nothing Then
                'A lone recognized primitive built through SdfKitAdapter has no
                'compiled scene of its own; present it as a one-primitive scene.
                Dim adapter = TryCast(root, SdfKitAdapter)
                ' An adapter whose Kind is 0 is treated as carrying no supported primitive.
                If adapter Is Nothing OrElse adapter.Kind = 0 Then
                    Throw New NotSupportedException("GPU rendering requires a compiled scene or a supported primitive. No geometry was uploaded.")
                End If

                ' This node exists only so ValidatePrimitive can check the adapter's primitive and
                ' hand back the compiled sweep through its ByRef argument.
                Dim primitive As New Scene.SceneGraph.SceneNode("Adapter") With {
                .Primitive = CType(adapter.Kind, Scene.SceneGraph.SceneNode.PrimitiveType),
                .PrimitiveParameters = adapter.Parameters,
                .SelfSmoothRadius = adapter.SelfSmoothRadius
            }

                ' The inverse, not the adapter's forward matrix, is what the field row stores, so
                ' it must exist and be finite.
                Dim inverse As Matrix4x4
                Dim sweep As CompiledSweep = Nothing
                Scene.SceneGraph.SceneCompiler.ValidatePrimitive(primitive, sweep)
                ' The checks short-circuit in order: an infinite forward matrix is rejected before
                ' inversion, and a singular or overflowing inverse is rejected after it.
                If Not Scene.SceneGraph.SceneCompiler.MatrixFinite(adapter.TransformMatrix) OrElse
               Not Matrix4x4.Invert(adapter.TransformMatrix, inverse) OrElse
               Not Scene.SceneGraph.SceneCompiler.MatrixFinite(inverse) Then
                    Throw New ArgumentException("Primitive transform must be finite and invertible.")
                End If
                ' The parameter array is cloned so the instruction does not share the adapter's
                ' array. PrimitiveId 0 matches the single Guid.Empty node id, so this primitive's
                ' material lands in material row 0.
                Dim instruction As New FieldInstruction() With {
                .Primitive = CType(adapter.Kind, Scene.SceneGraph.SceneNode.PrimitiveType),
                .Parameters = CType(adapter.Parameters.Clone(), Single()),
                .Inverse = inverse,
                .DistanceScale = AffineDistance.ScaleFromInverse(inverse),
                .SelfOffset = adapter.SelfSmoothRadius,
                .Sweep = sweep,
                .PrimitiveId = 0
                }
                ' One instruction, one primitive node id and the adapter's own bounds make up the
                ' synthetic scene.
                compiledRoot = New CompiledScene({instruction}, {Guid.Empty}, adapter.GetBounds())
            End If

            ' Counts every 320-float row the upload will hold. That is one per instruction, plus
            ' per sweep its segments and all sections but the first, plus one per skin bone. For
            ' example, 3 instructions where one sweep has 4 segments and 3 sections give 3 + 4 + 2
            ' = 9 rows.
            Dim targetCount As Integer = compiledRoot.InstructionCount +
            compiledRoot.Instructions.Sum(Function(instruction)
                                              Return (If(instruction.Sweep Is Nothing, 0,
                                              instruction.Sweep.Segments.Length + instruction.Sweep.Sections.Length - 1)) +
                                                     If(instruction.Skin Is Nothing, 0, instruction.Skin.Bones.Count)
                                          End Function)
            ' The limit applies to the total row count from above, bone rows included.
            If targetCount > 65536 Then
                Throw New NotSupportedException(
                "Sweep scene exceeds the GPU data limit. Reduce the number or complexity of paths.")
            End If
            ' Capacity is preallocated from the row count just computed.
            Dim rows As New List(Of Single)(targetCount * 320)
            Dim overlays As New List(Of Single)
            ' Every instruction adds exactly 8 floats to the index, so index entry k belongs to
            ' instruction k.
            Dim indexRows As New List(Of Single)(compiledRoot.InstructionCount * 8)
            Dim sweepTargets As New List(Of (Integer, Integer, CompiledSweep))
            Dim textTargets As New List(Of (Integer, CompiledText))

            For Each instruction In compiledRoot.Instructions
                If instruction.IsOperation Then
                    ' The margin is a running sum over all operations, not a maximum. For example,
                    ' two blends of radius 0.2 with no softness add 0.5.
                    layout.CullMargin += 1.25F * (instruction.BlendRadius + instruction.EdgeSoftness)
                    ' Detail operations, and blends whose shape is not Round, mark the field as no
                    ' longer a true distance.
                    If FieldMath.IsDetail(instruction.Operation) OrElse
                       (instruction.BlendRadius > 0.0F AndAlso instruction.BlendShape <> SceneNode.BlendShape.Round) Then
                        layout.TrueDistances = False
                    End If
                    ' A material blend width is kept only for non-Hard blends that are not
                    ' SymmetricDifference and are either non-detail or Paint. A positive
                    ' MaterialWidth wins; otherwise the blend radius is used. For example, width 0
                    ' with radius 0.2 gives 0.2.
                    Dim ownerWidth As Single = If(instruction.MaterialBlend <> SceneNode.MaterialBlend.Hard AndAlso
                                                  instruction.Operation <> Scene.SceneGraph.SceneNode.BooleanMode.SymmetricDifference AndAlso
                                                  (Not FieldMath.IsDetail(instruction.Operation) OrElse
                                                   instruction.Operation = Scene.SceneGraph.SceneNode.BooleanMode.Paint),
                                                  If(instruction.MaterialWidth > 0.0F, instruction.MaterialWidth, instruction.BlendRadius), 0.0F)
                    ' Index layout for operations: opcode plus base, blend radius, owner width, a
                    ' -2 marker, blend mode (only when an owner width exists), edge softness,
                    ' blend shape and steps. The -2 sets operation entries apart from domain
                    ' entries (-3/-4) and primitive entries, whose slot 3 holds a bound radius or
                    ' -1.
                    indexRows.AddRange({
                    OperationTypeBase + CInt(instruction.Operation),
                    instruction.BlendRadius,
                    ownerWidth,
                    -2.0F,
                    If(ownerWidth > 0.0F, CSng(instruction.MaterialBlend), 0.0F),
                    instruction.EdgeSoftness,
                    CSng(instruction.BlendShape),
                    instruction.BlendSteps
                })
                    'A plain union over a previous owner row takes over that row's blend.
                    Dim baseAt = indexRows.Count - 16
                    ' After appending 8 floats, baseAt points to the previous index entry. Slot 3
                    ' above -1.5 means that entry is a primitive, not an operation or domain
                    ' marker. Its zeroed slots 4 to 7 then receive a flag of 1 plus this union's
                    ' radius, shape and steps.
                    If instruction.Operation = Scene.SceneGraph.SceneNode.BooleanMode.Union AndAlso ownerWidth = 0.0F AndAlso
                   baseAt >= 0 AndAlso indexRows(baseAt + 3) > -1.5F Then
                        indexRows(baseAt + 4) = 1
                        indexRows(baseAt + 5) = instruction.BlendRadius
                        indexRows(baseAt + 6) = CSng(instruction.BlendShape)
                        indexRows(baseAt + 7) = CSng(instruction.BlendSteps)
                    End If
                    'An operation row holds only its opcode and blend radius.
                    rows.AddRange({OperationTypeBase + CInt(instruction.Operation), 0.0F, instruction.BlendRadius, 0.0F})
                    ' The 4 header floats plus 316 zeros keep every row exactly 320 floats, so row
                    ' k always starts at float k × 320.
                    rows.AddRange(New Single(315) {})
                    Continue For
                End If

                'A domain begin carries the skin table; a domain end holds an empty row.
                If instruction.Domain <> DomainKind.None OrElse
               instruction.Primitive - 1 > 6 OrElse
               Not instruction.Deformation.IsNone Then
                    ' Domain markers, primitives whose enum value is above 7, and any deformation
                    ' also disable true distances.
                    layout.TrueDistances = False
                End If
                ' A domain's index entry carries only its marker: -3 for Begin and -4 for any
                ' other domain kind.
                If instruction.Domain <> DomainKind.None Then
                    indexRows.AddRange({0.0F, 0.0F, 0.0F,
                                        If(instruction.Domain = DomainKind.Begin, -3.0F, -4.0F),
                                        0.0F, 0.0F, 0.0F, 0.0F})
                    ' The domain row reuses primitive-row positions: onion values at 12 to 15, the
                    ' inverse at 16 to 31 and deformation in the last 28 floats. Slots 4 to 7 hold
                    ' skin data. An End domain leaves the row all zeros.
                    Dim domainRow As Single() = New Single(319) {}
                    If instruction.Domain = DomainKind.Begin Then
                        domainRow(1) = instruction.DistanceScale
                        domainRow(3) = instruction.SelfOffset
                        domainRow(12) = instruction.OnionLayerCount
                        domainRow(13) = instruction.OnionLayerSpacing
                        domainRow(14) = If(instruction.SelfOnion, 1.0F, 0.0F)
                        domainRow(15) = If(instruction.Deformation.IsNone, 0.0F, 1.0F)
                        Dim inverse = instruction.Inverse
                        Dim forward = instruction.World
                        ' The inverse is written in row-major order, matching the primitive rows.
                        Array.Copy({inverse.M11, inverse.M12, inverse.M13, inverse.M14,
                                inverse.M21, inverse.M22, inverse.M23, inverse.M24,
                                inverse.M31, inverse.M32, inverse.M33, inverse.M34,
                                inverse.M41, inverse.M42, inverse.M43, inverse.M44},
                               0, domainRow, 16, 16)
                        ' The forward matrix is written column by column. Its first three columns
                        ' become twelve floats at 36 to 47, and the fourth column (M14 to M44) is
                        ' dropped.
                        Array.Copy({forward.M11, forward.M21, forward.M31, forward.M41,
                                forward.M12, forward.M22, forward.M32, forward.M42,
                                forward.M13, forward.M23, forward.M33, forward.M43},
                               0, domainRow, 36, 12)
                        ' Copies 28 floats, so they fill indices 292 to 319.
                        Array.Copy(DeformationValues(instruction), 0, domainRow, domainRow.Length - 7 * 4, 7 * 4)
                        ' Without a skin, slot 6 stays 1; a skinned domain overwrites it with 0.8.
                        domainRow(6) = 1
                        If instruction.Skin IsNot Nothing Then
                            domainRow(4) = instruction.Skin.Bones.Count
                            ' Bone rows are appended after every instruction row, so the first
                            ' bone's row is InstructionCount plus the overlay rows already queued.
                            ' For example, 10 instructions and 2 earlier segment rows put it at
                            ' row 12.
                            domainRow(5) = compiledRoot.InstructionCount + overlays.Count \ 320
                            domainRow(6) = 0.8F
                            domainRow(7) = instruction.Skin.Rate
                            For Each bone In instruction.Skin.Bones
                                ' Bone overlay layout: head, parent and tail with a zero pad at 0
                                ' to 7; the plane at 12 to 14; the rest matrix at 16 to 31; the
                                ' real and dual quaternions and a rigid flag at 36 to 44; rest
                                ' head, tail, plane and a zero pad at 46 to 55.
                                Dim overlay(319) As Single
                                Dim rest = bone.ToRest
                                ' This Array.Copy overload copies from index 0 of both arrays, so
                                ' the 8 values land at 0 to 7, not at 8.
                                Array.Copy({bone.Head.X, bone.Head.Y, bone.Head.Z, bone.Parent,
                                    bone.Tail.X, bone.Tail.Y, bone.Tail.Z, 0.0F}, overlay, 8)
                                Array.Copy({bone.Plane.X, bone.Plane.Y, bone.Plane.Z}, 0, overlay, 12, 3)
                                Array.Copy({rest.M11, rest.M12, rest.M13, rest.M14,
                                    rest.M21, rest.M22, rest.M23, rest.M24,
                                    rest.M31, rest.M32, rest.M33, rest.M34,
                                    rest.M41, rest.M42, rest.M43, rest.M44}, 0, overlay, 16, 16)
                                Array.Copy({bone.Real.X, bone.Real.Y, bone.Real.Z, bone.Real.W,
                                    bone.Dual.X, bone.Dual.Y, bone.Dual.Z, bone.Dual.W,
                                    If(bone.Rigid, 1.0F, 0.0F)}, 0, overlay, 36, 9)
                                Array.Copy({bone.RestHead.X, bone.RestHead.Y, bone.RestHead.Z,
                                    bone.RestTail.X, bone.RestTail.Y, bone.RestTail.Z,
                                    bone.RestPlane.X, bone.RestPlane.Y, bone.RestPlane.Z, 0.0F}, 0, overlay, 46, 10)
                                overlays.AddRange(overlay)
                            Next
                        End If
                    End If
                    ' Both Begin and End domains consume one instruction row, which keeps row k
                    ' aligned with instruction k.
                    rows.AddRange(domainRow)
                    Continue For
                End If

                Dim parameters = instruction.Parameters
                ' These four floats fill slots 4 to 7 of the primitive row. Their meaning depends
                ' on the primitive type.
                Dim extendedParameters As Single() = New Single(3) {}
                Select Case instruction.Primitive
                    Case Scene.SceneGraph.SceneNode.PrimitiveType.SweptCustom
                        ' Slot 0 holds the profile point count (two floats per point), slot 1 the
                        ' segment count and slot 2 the first overlay row of this sweep's segments.
                        ' Segment rows are queued right after, so slot 2 points at them.
                        extendedParameters(0) = instruction.Sweep.Profile.Length \ 2
                        extendedParameters(1) = instruction.Sweep.Segments.Length
                        extendedParameters(2) = compiledRoot.InstructionCount + overlays.Count \ 320
                        extendedParameters(3) = instruction.OutlineReach
                        'The outline fields are uploaded compacted; each sweep pass reads the
                        'layer its textures were filled into.
                        sweepTargets.Add((rows.Count \ 320, CInt(extendedParameters(2)), instruction.Sweep))
                    Case Scene.SceneGraph.SceneNode.PrimitiveType.ExtrudedText
                        'Extent and depth of the glyph run.
                        extendedParameters(0) = instruction.Text.HalfDepth
                        ' Slot 0 holds the half depth, then the width and height of the run. The
                        ' target list records this instruction's row so its outline entry can be
                        ' filled later.
                        extendedParameters(1) = instruction.Text.Width
                        extendedParameters(2) = instruction.Text.Height
                        'The dense glyph table grows with the string, so the footprints of the
                        'runs present this frame follow the field maps in the outline rasters.
                        textTargets.Add((rows.Count \ 320, instruction.Text))
                    ' The point count uses integer division, and the last parameter goes in slot 1
                    ' on its own. For example, 9 parameters give 4 points and parameters(8).
                    Case Scene.SceneGraph.SceneNode.PrimitiveType.ExtrudedCustom, Scene.SceneGraph.SceneNode.PrimitiveType.RevolvedCustom
                        extendedParameters(0) = parameters.Length \ 2
                        extendedParameters(1) = parameters(parameters.Length - 1)
                    Case Scene.SceneGraph.SceneNode.PrimitiveType.Sphere
                        extendedParameters(0) = parameters(0)
                    ' Each full size is halved. For example, sizes 2, 4 and 6 become 1, 2 and 3.
                    Case Scene.SceneGraph.SceneNode.PrimitiveType.Box
                        For axis = 0 To 2
                            extendedParameters(axis) = parameters(axis) * 0.5F
                        Next
                    ' The first parameter is kept and the second halved.
                    Case Scene.SceneGraph.SceneNode.PrimitiveType.Cylinder
                        extendedParameters(0) = parameters(0)
                        extendedParameters(1) = parameters(1) * 0.5F
                    Case Scene.SceneGraph.SceneNode.PrimitiveType.Torus
                        extendedParameters(0) = parameters(0)
                        extendedParameters(1) = parameters(1)
                    ' The order is swapped: the halved second parameter comes first, then the
                    ' first.
                    Case Scene.SceneGraph.SceneNode.PrimitiveType.Capsule
                        extendedParameters(0) = parameters(1) * 0.5F
                        extendedParameters(1) = parameters(0)
                    ' The two parameters are swapped, with no scaling.
                    Case Scene.SceneGraph.SceneNode.PrimitiveType.Cone
                        extendedParameters(0) = parameters(1)
                        extendedParameters(1) = parameters(0)
                    ' Any primitive with a catalog label copies its parameters unchanged. More
                    ' than 4 parameters would make Array.Copy throw.
                    Case Else
                        If Scene.SceneGraph.PrimitiveCatalog.Labels(instruction.Primitive).Length = 0 Then
                            Throw New NotSupportedException($"GPU primitive {instruction.Primitive} is unsupported.")
                        End If
                        Array.Copy(parameters, extendedParameters, parameters.Length)
                End Select

                ' The primitive type is stored minus 1, next to the distance scale, primitive id
                ' and self offset.
                rows.AddRange({CSng(instruction.Primitive - 1), instruction.DistanceScale, instruction.PrimitiveId, instruction.SelfOffset})
                rows.AddRange(extendedParameters)
                ' Swept primitives store their inner reach clamped to 0 or more; all others store
                ' the revolution angle in degrees.
                Dim rowReach As Single = If(instruction.Sweep IsNot Nothing,
                                        Math.Max(instruction.Sweep.Inner, 0),
                                        instruction.RevolutionAngleDegrees)
                rows.AddRange({instruction.Elongation.X, instruction.Elongation.Y, instruction.Elongation.Z, rowReach})
                ' Slots 12 to 15 have the same layout as a Begin domain row.
                rows.AddRange({instruction.OnionLayerCount, instruction.OnionLayerSpacing, If(instruction.SelfOnion, 1.0F, 0.0F), If(instruction.Deformation.IsNone, 0.0F, 1.0F)})
                Dim toLocal = instruction.Inverse
                rows.AddRange({toLocal.M11, toLocal.M12, toLocal.M13, toLocal.M14,
                       toLocal.M21, toLocal.M22, toLocal.M23, toLocal.M24,
                       toLocal.M31, toLocal.M32, toLocal.M33, toLocal.M34,
                       toLocal.M41, toLocal.M42, toLocal.M43, toLocal.M44})

                ' The bounding sphere is the box center plus half its diagonal. For example,
                ' (0,0,0) to (2,2,1) gives center (1,1,0.5) and radius 1.5. Unbounded primitives
                ' get radius -1.
                Dim bounds = instruction.WorldBounds()
                Dim boundsRow As Single() = {0.0F, 0.0F, 0.0F, -1.0F}
                If bounds.IsFinite Then
                    Dim center = bounds.Center
                    boundsRow = {center.X, center.Y, center.Z, bounds.Size.Length() * 0.5F}
                End If
                rows.AddRange(boundsRow)
                ' The same four floats become the index entry's first half. The four zeros after
                ' them are what a following plain union may fill in.
                indexRows.AddRange(boundsRow)
                indexRows.AddRange(New Single(3) {})
                ' This 256-float block spans slots 36 to 291, after which the 28 deformation
                ' floats close the row at 319.
                Dim values As Single() = New Single(255) {}
                ' Both copies start at index 0 and omit the last element. A sweep profile
                ' overwrites custom parameters, and more than 257 floats would make Array.Copy
                ' throw.
                If Scene.SceneGraph.PrimitiveCatalog.IsCustom(instruction.Primitive) Then Array.Copy(parameters, values, parameters.Length - 1)
                If instruction.Sweep IsNot Nothing Then Array.Copy(instruction.Sweep.Profile, values, instruction.Sweep.Profile.Length - 1)
                rows.AddRange(values)
                rows.AddRange(DeformationValues(instruction))
                ' One overlay row per segment. Start, tangent, normal and start plane with their
                ' scalars fill 0 to 15, and the remaining values go at 32 to 45.
                If instruction.Sweep IsNot Nothing Then
                    For segment = 0 To instruction.Sweep.Segments.Length - 1
                        Dim source = instruction.Sweep.Segments(segment)
                        Dim start = {source.Start.X, source.Start.Y, source.Start.Z, source.Length,
                                 source.Tangent.X, source.Tangent.Y, source.Tangent.Z, source.ProfileRadius,
                                 source.Normal.X, source.Normal.Y, source.Normal.Z, source.StartScale,
                                 source.StartPlane.X, source.StartPlane.Y, source.StartPlane.Z, source.EndScale}
                        Dim row As Single() = New Single(319) {}
                        Array.Copy(start, row, start.Length)
                        row(36) = source.EndPlane.X
                        row(37) = source.EndPlane.Y
                        row(38) = source.EndPlane.Z
                        row(39) = source.StartCorrection
                        row(35) = source.EndCorrection
                        row(32) = source.BoundRadius
                        ' Slots 33 and 34 flag whether the end directions differ from the segment
                        ' tangent; they are 0 when equal.
                        row(33) = If(source.StartDirection = source.Tangent, 0.0F, 1.0F)
                        row(34) = If(source.EndDirection = source.Tangent, 0.0F, 1.0F)
                        row(40) = source.FromSection
                        row(41) = source.ToSection
                        row(42) = source.StartBlend
                        row(43) = source.EndBlend
                        row(44) = source.StartTwist
                        row(45) = source.EndTwist
                        overlays.AddRange(row)
                    Next
                    ' Section 0 gets no row of its own; its outline entry uses the primitive row.
                    ' Sections 1 onward follow the segment rows in order.
                    For section = 1 To instruction.Sweep.Sections.Length - 1
                        Dim source = instruction.Sweep.Sections(section)
                        Dim row(319) As Single
                        ' Slot 4 holds the section's point count. Its floats, minus the last,
                        ' start at slot 36.
                        row(4) = source.Length \ 2
                        Array.Copy(source, 0, row, 36, source.Length - 1)
                        overlays.AddRange(row)
                    Next
                End If
            Next
            ' Appending overlays last makes their row numbers start exactly at InstructionCount,
            ' which the indices stored above rely on.
            rows.AddRange(overlays)

            ' The index ends with one 8-float entry per instruction.
            layout.Index = indexRows.ToArray()
            'Each swept-solid pass's outline is uploaded compacted: a per-field table
            '(layer, origin, cell, the projected footprint) over the stacked
            'field-major rasters of this frame.
            Dim rowFloats As Integer = 320
            ' The outline table has 8 floats per final row, overlays included. Rows without an
            ' outline keep zeros.
            Dim fieldInfo = New Single(rows.Count \ rowFloats * 8 - 1) {}
            Dim rasters As New List(Of Single)
            Dim maps = 0
            For Each target In sweepTargets
                Dim sweep = target.Item3
                For field = 0 To sweep.Fields.Length - 1
                    ' Field 0 belongs to the primitive row itself, and field k belongs to section
                    ' k's overlay row, found after the sweep's segment rows.
                    Dim row = If(field = 0, target.Item1, target.Item2 + sweep.Segments.Length + field - 1)
                    Dim info = sweep.Fields(field)
                    ' Slot 0 is the raster layer, followed by origin, cell size and the low and
                    ' high footprint corners.
                    Array.Copy({maps, info.Origin.X, info.Origin.Y, info.Cell, info.Low.X, info.Low.Y, info.High.X, info.High.Y},
                               0, fieldInfo, row * 8, 8)
                    rasters.AddRange(info.Values)
                    ' Each field uses one layer. For example, a 3-field sweep takes layers 0 to 2,
                    ' and the next target starts at 3.
                    maps += 1
                Next
            Next
            'Text fields rasterize the whole string on the CPU; their tiles follow
            'the sweep rasters.
            For Each target In textTargets
                Dim text = target.Item2
                ' A text run gets one table entry, whose layer is its first tile. Its tiles then
                ' take consecutive layers, row by row.
                Array.Copy({maps, text.Origin.X, text.Origin.Y, text.Cell, text.Low.X, text.Low.Y, text.High.X, text.High.Y},
                           0, fieldInfo, target.Item1 * 8, 8)
                For down = 0 To text.TilesDown - 1
                    For across = 0 To text.TilesAcross - 1
                        rasters.AddRange(text.Tile(across, down))
                        maps += 1
                    Next
                Next
            Next
            layout.OutlineInfo = fieldInfo
            layout.OutlineMaps = rasters.ToArray()
            ' The layer count equals the total number of fields and tiles stacked into the
            ' rasters.
            layout.OutlineLayers = maps

            ' Primitive and mesh materials share this list, so a path used by both gets one index.
            ' List IndexOf compares strings ordinally.
            Dim textures As New List(Of String)
            ' Materials are indexed by primitive id, 48 floats each. Ids with no matching
            ' primitive instruction keep zero rows, and when ids repeat, the later instruction's
            ' values win.
            Dim materialFloats As Single() = New Single(compiledRoot.PrimitiveNodeIds.Count * 48 - 1) {}
            'Material rows follow the scene's primitive ids.
            For index = 0 To compiledRoot.InstructionCount - 1
                Dim instruction = compiledRoot.Instructions(index)
                If instruction.IsOperation OrElse instruction.Domain <> DomainKind.None OrElse instruction.PrimitiveId < 0 OrElse
                   instruction.PrimitiveId >= compiledRoot.PrimitiveNodeIds.Count Then Continue For
                Dim material = instruction.Material
                Dim destination = instruction.PrimitiveId * 48
                ' Color channels are raised to the 2.2 power, the usual approximate conversion
                ' from gamma-encoded to linear color.
                materialFloats(destination) = MathF.Pow(material.Color.X, 2.2F)
                materialFloats(destination + 1) = MathF.Pow(material.Color.Y, 2.2F)
                materialFloats(destination + 2) = MathF.Pow(material.Color.Z, 2.2F)
                materialFloats(destination + 3) = material.Emission
                materialFloats(destination + 4) = material.Metallic
                materialFloats(destination + 5) = material.Roughness
                materialFloats(destination + 6) = material.NormalStrength
                materialFloats(destination + 7) = CSng(material.Mapping)
                materialFloats(destination + 8) = material.Tiling
                ' Slot 9 records the instruction index that wrote this row.
                materialFloats(destination + 9) = index
                materialFloats(destination + 10) = material.Transmission
                materialFloats(destination + 11) = material.RefractiveIndex
                ' Texture slots 0 to 6 map to floats 12 to 18. Each holds an index into the shared
                ' texture list, or -1 when no path is set.
                For slot = 0 To 6
                    Dim map As String = material.Map(CType(slot, Scene.SceneGraph.TextureSlot))
                    Dim mapIndex As Integer = -1
                    If map.Length > 0 Then
                        mapIndex = textures.IndexOf(map)
                        If mapIndex < 0 Then
                            textures.Add(map)
                            mapIndex = textures.Count - 1
                        End If
                    End If
                    materialFloats(destination + 12 + slot) = mapIndex
                Next
                'Height displaces the march's own surface; without a loaded height map
                'its slot is cleared and the step factor stays 1.
                Dim height As HeightMap = If(material.HeightReach > 0.0F,
                                         HeightMap.Load(material.Map(Scene.SceneGraph.TextureSlot.Height)), Nothing)
                If height Is Nothing Then materialFloats(destination + 12 + 6) = -1.0F
                ' Slot 19 holds the height amount, 20 the midpoint and 21 the step factor. A
                ' missing height map zeroes the amount and leaves the factor at 1.
                materialFloats(destination + 19) = If(height Is Nothing, 0.0F, material.HeightAmount)
                materialFloats(destination + 20) = material.HeightMid
                materialFloats(destination + 21) = If(height Is Nothing, 1.0F, height.StepFactor(material))
                'The instance's texture projection frame.
                Dim textureFrame = instruction.TextureProjection
                ' The projection frame is written row-major into floats 24 to 39.
                Array.Copy({textureFrame.M11, textureFrame.M12, textureFrame.M13, textureFrame.M14,
                    textureFrame.M21, textureFrame.M22, textureFrame.M23, textureFrame.M24,
                    textureFrame.M31, textureFrame.M32, textureFrame.M33, textureFrame.M34,
                    textureFrame.M41, textureFrame.M42, textureFrame.M43, textureFrame.M44},
                    0, materialFloats, destination + 24, 16)
                Dim place = material.Place
                ' The six stored elements of Place fill floats 40 to 45.
                materialFloats(destination + 40) = place.M11
                materialFloats(destination + 41) = place.M12
                materialFloats(destination + 42) = place.M21
                materialFloats(destination + 43) = place.M22
                materialFloats(destination + 44) = place.M31
                materialFloats(destination + 45) = place.M32
            Next

            Dim materialStrideFloats As Integer = 48
            Dim materialRows As New List(Of Single)(materialFloats)
            ' Each mesh gets the first material row of its imported slots, or -1 when its asset
            ' fails to load.
            Dim meshMaterialBases(compiledRoot.Meshes.Count - 1) As Integer
            For meshIndex = 0 To compiledRoot.Meshes.Count - 1
                meshMaterialBases(meshIndex) = -1
                Dim asset = MeshAsset.TryLoad(compiledRoot.Meshes(meshIndex).Source)
                If asset Is Nothing Then Continue For
                ' Mesh rows follow the primitive rows. For example, with 5 primitive ids a first
                ' loaded mesh starts at row 5, and if it has 3 materials the next loaded mesh
                ' starts at 8.
                meshMaterialBases(meshIndex) = materialRows.Count \ materialStrideFloats
                Dim instanceMaterials = compiledRoot.Meshes(meshIndex).Materials
                For authoredSlot = 0 To asset.Materials.Length - 1
                    'Per-material authoring overrides imported slots.
                    Dim slot = If(instanceMaterials IsNot Nothing AndAlso authoredSlot < instanceMaterials.Length AndAlso
                              instanceMaterials(authoredSlot) IsNot Nothing, instanceMaterials(authoredSlot), asset.Materials(authoredSlot))
                    Dim row As Single() = New Single(materialStrideFloats - 1) {}
                    row(0) = MathF.Pow(slot.Color.X, 2.2F)
                    row(1) = MathF.Pow(slot.Color.Y, 2.2F)
                    row(2) = MathF.Pow(slot.Color.Z, 2.2F)
                    row(3) = slot.Emission
                    row(4) = slot.Metallic
                    row(5) = slot.Roughness
                    row(6) = slot.NormalStrength
                    row(7) = CSng(TextureMapping.UV)
                    row(8) = slot.Tiling
                    ' Slot 9 is -1 because no instruction owns mesh materials.
                    row(9) = -1
                    row(10) = 0
                    'Imported slots carry no transmission.
                    row(11) = slot.RefractiveIndex
                    For texture = 0 To 6
                        Dim map = slot.Map(CType(texture, Scene.SceneGraph.TextureSlot))
                        Dim mapIndex As Integer = -1
                        ' Height maps are never indexed for mesh materials. Together with an
                        ' amount of 0 and a step factor of 1, this keeps height displacement off.
                        If map.Length > 0 AndAlso texture <> Scene.SceneGraph.TextureSlot.Height Then
                            mapIndex = textures.IndexOf(map)
                            If mapIndex < 0 Then
                                textures.Add(map)
                                mapIndex = textures.Count - 1
                            End If
                        End If
                        row(12 + texture) = mapIndex
                    Next
                    row(19) = 0
                    row(20) = 0.5F
                    row(21) = 1
                    ' Slots 24, 29, 34 and 39 are the diagonal of the 4×4 block at 24 to 39,
                    ' making the texture projection the identity.
                    row(24) = 1
                    row(29) = 1
                    row(34) = 1
                    row(39) = 1
                    Dim place = slot.Place
                    row(40) = place.M11
                    row(41) = place.M12
                    row(42) = place.M21
                    row(43) = place.M22
                    row(44) = place.M31
                    row(45) = place.M32
                    materialRows.AddRange(row)
                Next
            Next
            ' The final table holds primitive rows first, then the rows of each loaded mesh in
            ' mesh order.
            materialFloats = materialRows.ToArray()

            layout.MeshMaterialBases = meshMaterialBases
            layout.Materials = materialFloats
            layout.Textures = textures.ToArray()

            'A scene with realizable bounds carries them, slightly padded, into the
            'layout.
            Dim sceneBounds = compiledRoot.LooseBounds
            ' Unbounded scenes leave the layout's default bounds. HasBounds is set only if the
            ' padded bounds are still finite.
            If sceneBounds.IsFinite Then
                layout.Bounds = sceneBounds.Expanded(0.01F)
                layout.HasBounds = layout.Bounds.IsFinite
            End If

            ' The return holds instruction rows followed by overlay rows. Its length is always a
            ' multiple of 320.
            Return rows.ToArray()
        End Function

        '''<summary>Converts the deformation's angles to radians and lays out its shader values.</summary>
        Private Function DeformationValues(instruction As FieldInstruction) As Single()
            Dim deformation = instruction.Deformation
            ' Twist and bend are vectors; each component is scaled by π/180.
            Dim twist = deformation.Twist * 0.017453292F
            Dim bend = deformation.Bend * 0.017453292F
            Return {twist.X, twist.Y, twist.Z, deformation.NoiseAmount,
                bend.X, bend.Y, bend.Z, deformation.NoiseFrequency,
                deformation.Taper.X, deformation.Taper.Y, deformation.Taper.Z, deformation.RadialCount,
                deformation.RepeatX, deformation.RepeatY, deformation.RepeatZ, deformation.RadialRadius,
                deformation.RepeatSpacing.X, deformation.RepeatSpacing.Y, deformation.RepeatSpacing.Z, deformation.RadialAxis,
                instruction.TaperReach.X, instruction.TaperReach.Y, instruction.TaperReach.Z, 0.0F,
                instruction.TwistReach.X, instruction.TwistReach.Y, instruction.TwistReach.Z, 0.0F}
        End Function
    End Module
End Namespace
