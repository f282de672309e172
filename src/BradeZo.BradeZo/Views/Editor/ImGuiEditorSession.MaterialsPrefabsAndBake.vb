' Handles the editor session's commands for materials, prefabs and texture bakes. It applies
' library materials to primitives or to the material slots of imported meshes, and places,
' renames, deletes and reveals prefabs. ApplyMaterial and ApplyMeshMaterial look their node up
' again by id and write their changes inside the scene's ApplyEdit before setting the status text.
' A material drop traces both the trace scene's primitives and its posed, skinned meshes, and the
' nearer hit receives the material. A bake takes a posed snapshot on the calling thread, then
' compiles and bakes it on a worker task. File and folder dialogs are queued on the WPF dispatcher
' when an Application is running.
Imports System.IO
Imports System.Numerics
Imports System.Threading
Imports System.Threading.Tasks
Imports System.Windows
Imports BradeZo.BradeZo.Core.Rendering.Output
Imports BradeZo.BradeZo.Core.Scene.SceneGraph
Imports BradeZo.BradeZo.Core.SDF.Evaluation
Imports BradeZo.BradeZo.Licensing
Imports BradeZo.BradeZo.Utils.IO
Imports BradeZo.BradeZo.Utils.Math
Imports BradeZo.BradeZo.ViewModels
Imports BradeZo.UiInterop

Namespace Views.Editor

    Partial Public NotInheritable Class ImGuiEditorSession
        Implements IEditorSession

        ''' <summary>
        ''' Gives a library material to a primitive, or to every primitive beneath another node; a
        ''' mesh node is passed to ApplyMeshMaterial with slot -1, which covers all of its triangle
        ''' slots.
        ''' </summary>
        Public Sub ApplyMaterial(materialPath As String, nodeId As Guid) Implements IEditorSession.ApplyMaterial
            FinishOwnedEditAndRequireIdle()
            ' The node is looked up by id on each call, so a node removed since the caller saw it
            ' stops the command with a message for the user.
            Dim node = Find(_viewModel.Scene.RootNodes, nodeId)
            If node Is Nothing Then Throw New InvalidOperationException("That object is no longer in the scene.")
            If node.Kind = SceneNode.SceneNodeKind.Mesh Then
                ApplyMeshMaterial(materialPath, nodeId, -1)
                Return
            End If

            ' collect walks down the tree and stops at each primitive. A primitive is taken whole
            ' and its children are not searched, while any other node is only a path to its
            ' children. A group holding one primitive and a subgroup with two more yields three
            ' targets.
            Dim targets As New List(Of SceneNode)()
            Dim collect As Action(Of SceneNode) = Nothing
            collect = Sub(n)
                          If n.Kind = SceneNode.SceneNodeKind.Primitive Then
                              targets.Add(n)
                          Else
                              For Each child In n.Children
                                  collect(child)
                              Next
                          End If
                      End Sub
            If node.Kind = SceneNode.SceneNodeKind.Primitive Then targets.Add(node) Else collect(node)
            ' A group with nothing primitive beneath it, such as an empty group, is rejected
            ' before the material file is read.
            If targets.Count = 0 Then Throw New InvalidOperationException($"There is no primitive in '{node.Name}' to take a material.")

            ' The file is read once, and each target then receives its own Clone rather than
            ' sharing the loaded instance.
            Dim material = PrefabLibrary.LoadMaterial(materialPath)
            _viewModel.Scene.ApplyEdit(Sub()
                                           For Each p In targets
                                               ' Both branches leave a clone of the loaded material
                                               ' on the primitive. Paint takes its target ByRef, so
                                               ' Visual Basic writes the new value back to the
                                               ' Material property.
                                               If p.Material Is Nothing Then p.Material = material.Clone() Else Paint(p.Material, material)
                                           Next
                                       End Sub)

            ' A library material is named after the folder that holds its file, so a path such as
            ' Materials\Brick\file reports 'Brick'.
            Dim materialName = Path.GetFileName(Path.GetDirectoryName(Path.GetFullPath(materialPath)))
            _viewModel.StatusText = If(targets.Count = 1,
                $"Applied material '{materialName}' to '{targets(0).Name}'.",
                $"Applied material '{materialName}' to {targets.Count} primitives in '{node.Name}'.")
        End Sub

        ''' <summary>Paints <paramref name="source"/> over a material in place: a material cannot
        ''' change, so the target is given a copy of the source.</summary>
        Private Shared Sub Paint(ByRef target As SurfaceMaterial, source As SurfaceMaterial)
            ' Because target is ByRef, the assignment replaces what the caller passed in, and the
            ' old material object itself is not changed.
            target = source.Clone()
        End Sub

        ' ------------------------------------------------------------------
        '  Mesh imports: every material slot of an imported mesh is its own
        '  surface. These read and edit the scene node's override for one
        '  slot.
        ' ------------------------------------------------------------------

        Private Shared Function MeshSlots(node As SceneNode) As EditorMeshSlot()
            ' Non-mesh nodes and meshes whose file cannot be loaded yield an empty array rather
            ' than an error, so this can be called on any selected node.
            If node Is Nothing OrElse node.Kind <> SceneNode.SceneNodeKind.Mesh Then Return Array.Empty(Of EditorMeshSlot)()
            Dim asset = MeshAsset.TryLoad(node.MeshSource)
            If asset Is Nothing Then Return Array.Empty(Of EditorMeshSlot)()

            Dim [overrides] As SurfaceMaterial() = node.MeshMaterials
            ' Only slot ids that some triangle uses are listed, once each and in ascending order.
            ' Triangle slots {2, 0, 2, 1} give rows for 0, 1 and 2, and a material that no
            ' triangle refers to gets no row.
            Return asset.Imported.TriangleMaterials.Distinct().OrderBy(Function(slot) slot).
                Select(Function(slot)
                           Dim material As EditorMaterial = Nothing
                           ' Overrides may be missing or shorter than the slot ids. A slot with no
                           ' override shows the file's own material and is not marked changed.
                           If [overrides] IsNot Nothing AndAlso slot >= 0 AndAlso slot < [overrides].Length AndAlso [overrides](slot) IsNot Nothing Then material = ToEditorMaterial([overrides](slot))
                           ' The row's name comes from the imported material. The shown material
                           ' is the override when there is one, else the asset's own material, and
                           ' the last argument marks whether the slot is overridden.
                           Return New EditorMeshSlot(slot, asset.Imported.Materials(slot).Name, If(material, ToEditorMaterial(asset.Materials(slot))), material IsNot Nothing)
                       End Function).ToArray()
        End Function

        ''' <summary>
        ''' Returns the selected node after checking that it is a mesh, and hands back its asset
        ''' through the ByRef parameter. It uses MeshAsset.Load, where the read-only MeshSlots uses
        ''' TryLoad.
        ''' </summary>
        Private Function CurrentMesh(ByRef asset As MeshAsset) As SceneNode
            Dim node = CurrentNode()
            If node.Kind <> SceneNode.SceneNodeKind.Mesh Then Throw New InvalidOperationException("Select an imported mesh.")
            asset = MeshAsset.Load(node.MeshSource)
            Return node
        End Function

        ' A material on an imported mesh is mapped by the mesh's own UVs.
        Private Shared Function WithUvMapping(m As SurfaceMaterial) As SurfaceMaterial
            ' Every field of m is copied unchanged except the texture mapping, which is forced to
            ' UV. A material made for primitives therefore keeps its colour, maps and UV transform
            ' on a mesh.
            Return New SurfaceMaterial(m.Color, m.Metallic, m.Roughness, m.Emission, TextureMapping.UV, m.Tiling,
                                       m.NormalStrength, m.Maps(), m.Transmission, m.RefractiveIndex,
                                       m.HeightAmount, m.HeightMid, m.UvScale, m.UvOffset, m.UvRotation)
        End Function

        Private Shared Function WithSlot(node As SceneNode, asset As MeshAsset, slot As Integer,
                                         material As SurfaceMaterial) As SurfaceMaterial()
            ' The slot is checked against the asset's material list, not against the stored
            ' override array, which may be shorter.
            If slot < 0 OrElse slot >= asset.Materials.Length Then Throw New ArgumentOutOfRangeException(NameOf(slot), "The mesh has no such material slot.")
            ' The result always has one entry per asset material. With 4 materials and 2 stored
            ' overrides, entries 0 and 1 are copied and 2 and 3 stay Nothing; with 6 stored, the
            ' last 2 are dropped. A new array is built, so the node's current array is left as it
            ' was.
            Dim [overrides](asset.Materials.Length - 1) As SurfaceMaterial
            Array.Copy(node.MeshMaterials, [overrides], Math.Min(node.MeshMaterials.Length, [overrides].Length))
            [overrides](slot) = material
            Return [overrides]
        End Function

        ''' <summary>
        ''' Stores the edited material as the override for one slot of the selected mesh, switched
        ''' to UV mapping like every mesh override set here.
        ''' </summary>
        Public Sub SetMeshMaterial(slot As Integer, material As EditorMaterial) Implements IEditorSession.SetMeshMaterial
            Dim asset As MeshAsset = Nothing
            Dim node = CurrentMesh(asset)
            node.MeshMaterials = WithSlot(node, asset, slot, WithUvMapping(ToMaterial(material)))
        End Sub

        Public Sub SetMeshSmoothing(angle As Single) Implements IEditorSession.SetMeshSmoothing
            ' The range 0 to 180 is inclusive. NaN and infinities fail Single.IsFinite and are
            ' rejected with the same message.
            If Not Single.IsFinite(angle) OrElse angle < 0.0F OrElse angle > 180.0F Then Throw New ArgumentOutOfRangeException(NameOf(angle), "A smoothing angle is between 0 and 180 degrees.")
            Dim asset As MeshAsset = Nothing
            CurrentMesh(asset).MeshSmoothAngle = angle
        End Sub

        ''' <summary>
        ''' A Nothing override makes MeshSlots show the file's own material for that slot again and
        ''' stop marking it changed.
        ''' </summary>
        Public Sub ResetMeshMaterial(slot As Integer) Implements IEditorSession.ResetMeshMaterial
            Dim asset As MeshAsset = Nothing
            Dim node = CurrentMesh(asset)
            node.MeshMaterials = WithSlot(node, asset, slot, Nothing)
        End Sub

        ''' <summary>
        ''' A negative slot selects every slot that a triangle uses. Otherwise only the given slot
        ''' is set, after WithSlot checks its range.
        ''' </summary>
        Public Sub ApplyMeshMaterial(materialPath As String, meshId As Guid, slot As Integer) Implements IEditorSession.ApplyMeshMaterial
            FinishOwnedEditAndRequireIdle()
            Dim node = Find(_viewModel.Scene.RootNodes, meshId)
            If node Is Nothing OrElse node.Kind <> SceneNode.SceneNodeKind.Mesh Then Throw New InvalidOperationException("That mesh is no longer in the scene.")

            Dim asset = MeshAsset.Load(node.MeshSource)
            Dim material = WithUvMapping(PrefabLibrary.LoadMaterial(materialPath))
            Dim slots = If(slot < 0, asset.Imported.TriangleMaterials.Distinct().ToArray(), {slot})

            Dim [overrides] As SurfaceMaterial() = node.MeshMaterials
            ' WithSlot reads the overrides from a node, so a throwaway node carries the running
            ' array into each call. Each pass starts from the previous pass's result. For slots
            ' {0, 2} on a three-material mesh, the final array holds the new material at 0 and 2
            ' and keeps any earlier override at 1.
            For Each s In slots
                Dim scratch As New SceneNode("slot") With {.MeshMaterials = [overrides]}
                [overrides] = WithSlot(scratch, asset, s, material)
            Next

            ' All slot changes are written in one ApplyEdit, after every slot has passed
            ' WithSlot's check.
            _viewModel.Scene.ApplyEdit(Sub() node.MeshMaterials = [overrides])

            Dim materialName = Path.GetFileName(Path.GetDirectoryName(Path.GetFullPath(materialPath)))
            ' A single slot is reported by its imported material name; several slots are reported
            ' as every material of the mesh.
            _viewModel.StatusText = If(slots.Length = 1,
                $"Applied material '{materialName}' to '{asset.Imported.Materials(slots(0)).Name}' of '{node.Name}'.",
                $"Applied material '{materialName}' to every material of '{node.Name}'.")
        End Sub

        ' ------------------------------------------------------------------
        '  Material drops: a material follows the surface it is dropped on —
        '  a mesh's slot or a primitive, whichever the ray meets first.
        ' ------------------------------------------------------------------

        Public Sub ApplyMaterialAt(materialPath As String, origin As Vector3, direction As Vector3) Implements IEditorSession.ApplyMaterialAt
            Dim slot As Integer = 0
            Dim distance As Single = 0.0F
            ' TraceMeshSlot leaves distance at positive infinity when no mesh is hit, and a missed
            ' primitive trace also counts as infinitely far.
            Dim meshId = TraceMeshSlot(origin, direction, slot, distance)
            Dim primitive = TraceSurface(origin, direction)
            Dim primitiveDistance = If(primitive.Hit, Vector3.Distance(origin, primitive.Point), Single.PositiveInfinity)

            ' The mesh wins a tie or a nearer hit. A mesh and a primitive both at 3.0 give the
            ' mesh the material, and a primitive at 2.0 beats a mesh at 3.0.
            If meshId <> Guid.Empty AndAlso distance <= primitiveDistance Then
                ApplyMeshMaterial(materialPath, meshId, slot)
                Return
            End If

            ' When no mesh wins, a second trace maps the hit point to a primitive node id. A ray
            ' that meets nothing stops with a message.
            Dim primitiveId = TracePrimitive(origin, direction)
            If primitiveId = Guid.Empty Then Throw New InvalidOperationException("Drop a material onto a primitive or a mesh to give it that material.")
            ApplyMaterial(materialPath, primitiveId)
        End Sub

        ''' <summary>Finds the imported mesh slot under the ray in world
        ''' space, posing each mesh as the compiled scene does.</summary>
        Private Function TraceMeshSlot(origin As Vector3, direction As Vector3, ByRef slot As Integer,
                                       ByRef distance As Single) As Guid
            ' Starting at infinity lets the first mesh hit count. The slot stays -1 unless some
            ' mesh is hit.
            distance = Single.PositiveInfinity
            slot = -1
            ' A zero-length direction cannot be normalized, so it is treated as a miss.
            If direction.LengthSquared() < 1.0E-12F Then Return Guid.Empty
            direction = Vector3.Normalize(direction)

            ' Tracing the surface brings the compiled scene up to date, with
            ' the world matrices and joint deltas of this frame.
            TraceSurface(origin, direction)
            If _traceScene Is Nothing Then Return Guid.Empty

            Dim hit = Guid.Empty
            Dim hitSlot As Integer = -1
            ' Each mesh is skinned into world space with its world matrix and joint deltas, then
            ' traced with the best distance so far as the limit, so the nearest hit across all
            ' meshes wins.
            For Each mesh In _traceScene.Meshes
                Dim asset = MeshAsset.TryLoad(mesh.Source)
                If asset Is Nothing Then Continue For
                Dim vertices As Vector3() = Nothing
                Dim tangents As Vector3() = Nothing
                asset.Skin(mesh.World, mesh.JointDeltas, vertices, tangents)
                Dim triangle As Integer
                Dim u, v As Single
                Dim t = asset.Tree.Trace(vertices, asset.Imported.Triangles, origin, direction, distance, triangle, u, v)
                ' A negative triangle index means this mesh was missed. The hit triangle's
                ' material id becomes the reported slot.
                If triangle >= 0 AndAlso t < distance Then
                    distance = t
                    hit = mesh.Id
                    hitSlot = asset.Imported.TriangleMaterials(triangle)
                End If
            Next

            If hit <> Guid.Empty Then slot = hitSlot
            Return hit
        End Function

        ''' <summary>
        ''' Renders a size by size swatch of the edited material. Nothing is returned when the
        ''' swatch yields no pixels.
        ''' </summary>
        Public Function RenderMaterialPreview(material As EditorMaterial, size As Integer) As EditorImage Implements IEditorSession.RenderMaterialPreview
            Dim pixels = PrefabThumbnail.MaterialSwatch(ToMaterial(material), size)
            If pixels IsNot Nothing Then Return New EditorImage(size, size, pixels)
            Return Nothing
        End Function

        ''' <summary>
        ''' With no WPF Application the picker runs at once on the calling thread. Otherwise
        ''' BeginInvoke only queues it, so chosen runs after this method has returned.
        ''' </summary>
        Public Sub PickTexture(chosen As Action(Of String)) Implements IEditorSession.PickTexture
            ' The native dialog must open on the UI thread.
            Dim host = Application.Current
            If host Is Nothing Then
                PickPath(AddressOf _viewModel.PickTexturePath, Sub(path) chosen(path))
            Else
                host.Dispatcher.BeginInvoke(CType(Sub() PickPath(AddressOf _viewModel.PickTexturePath, Sub(path) chosen(path)), Action))
            End If
        End Sub

        Public Function TracePrimitive(origin As Vector3, direction As Vector3) As Guid Implements IEditorSession.TracePrimitive
            Dim hit = TraceSurface(origin, direction)
            If Not hit.Hit OrElse _traceScene Is Nothing Then Return Guid.Empty
            ' The trace scene is evaluated at the hit point to learn which primitive index owns
            ' that surface. An index outside PrimitiveNodeIds gives Guid.Empty.
            Dim primitive = _traceScene.Evaluate(hit.Point).PrimitiveId
            Return If(primitive >= 0 AndAlso primitive < _traceScene.PrimitiveNodeIds.Count, _traceScene.PrimitiveNodeIds(primitive), Guid.Empty)
        End Function

#Region " Scene "
        ''' <summary>
        ''' Inserts a loaded prefab under the node with parentId, with parent left Nothing when the
        ''' id is Guid.Empty. A file carrying the character library's file name, compared without
        ''' regard to case, goes to PlaceCharacter instead.
        ''' </summary>
        Public Sub PlacePrefab(prefabPath As String, parentId As Guid, worldPoint As Nullable(Of Vector3)) Implements IEditorSession.PlacePrefab
            FinishOwnedEditAndRequireIdle()
            Dim scene = _viewModel.Scene
            Dim parent As SceneNode = Nothing
            If parentId <> Guid.Empty Then parent = Find(scene.RootNodes, parentId)
            ' Guid.Empty means no parent, but an id naming a node that is no longer present is an
            ' error.
            If parentId <> Guid.Empty AndAlso parent Is Nothing Then Throw New InvalidOperationException("That object is no longer in the scene.")
            If String.Equals(Path.GetFileName(prefabPath), CharacterLibrary.FileName, StringComparison.OrdinalIgnoreCase) Then
                PlaceCharacter(prefabPath, parent, worldPoint)
                Return
            End If
            Dim prefab = PrefabLibrary.Load(prefabPath)

            ' The drop point is moved into the parent's local space through the inverse world
            ' matrix. If that matrix cannot be inverted, the prefab keeps its stored position.
            If worldPoint.HasValue Then
                Dim world = scene.GetWorldMatrix(If(parent, scene.GetDefaultParent()))
                Dim inverse As Matrix4x4
                If Matrix4x4.Invert(world, inverse) Then
                    Dim worldLocal = Vector3.Transform(worldPoint.Value, inverse)
                    Dim nodeLocal = prefab.Transform.ToMatrix().Translation
                    'Ground a new object at its bottom-centre, not its origin.
                    Try
                        ' The prefab is compiled alone to get its bounds; a failed compile, or
                        ' invalid or infinite bounds, falls back to its origin. For example,
                        ' bounds (-1,0,-2) to (3,4,2) give the point (1,0,0), and a drop at local
                        ' (5,0,5) moves the prefab by (4,0,5).
                        Dim framing = FramingBounds(SceneCompiler.Compile(New SceneNode() {prefab}, CancellationToken.None))
                        If framing.IsValid() AndAlso framing.IsFinite Then nodeLocal = New Vector3((framing.Min.X + framing.Max.X) * 0.5F, framing.Min.Y, (framing.Min.Z + framing.Max.Z) * 0.5F)
                    Catch _ex As SceneCompilationException
                    End Try
                    prefab.Transform.Position += worldLocal - nodeLocal
                End If
            End If

            scene.InsertNode(prefab, parent)
            _viewModel.StatusText = $"Placed prefab '{prefab.Name}'."
        End Sub

        Public Sub RenameAsset(prefabPath As String, name As String) Implements IEditorSession.RenameAsset
            ' A blank name is rejected before anything on disk is touched.
            If String.IsNullOrWhiteSpace(name) Then Throw New InvalidOperationException("A prefab needs a name.")
            Dim renamedFile = PrefabLibrary.Rename(prefabPath, name)
            ' A character keeps its name in its file and its folder keeps the old one.
            _viewModel.StatusText = $"Renamed prefab to '{If(Path.GetFileName(renamedFile) = CharacterLibrary.FileName, CharacterLibrary.ReadName(renamedFile), Path.GetFileName(Path.GetDirectoryName(renamedFile)))}'."
        End Sub

        Public Sub DeleteAsset(prefabPath As String) Implements IEditorSession.DeleteAsset
            ' The name shown is the prefab's folder name, taken before the delete so the status
            ' can still report it.
            Dim name = Path.GetFileName(Path.GetDirectoryName(Path.GetFullPath(prefabPath)))
            PrefabLibrary.Delete(prefabPath)
            _viewModel.StatusText = $"Moved prefab '{name}' to the Recycle Bin."
        End Sub

        Public Sub RevealAsset(assetPath As String) Implements IEditorSession.RevealAsset
            ' A blank path is ignored silently, while a path that exists as neither a folder nor a
            ' file raises an error.
            If String.IsNullOrWhiteSpace(assetPath) Then Return
            Dim full = Path.GetFullPath(assetPath)
            ' A folder is opened in Explorer; for a file, its folder is opened with the file
            ' selected through the /select switch.
            If System.IO.Directory.Exists(full) Then
                System.Diagnostics.Process.Start(New System.Diagnostics.ProcessStartInfo("explorer.exe", $"""{full}""") With {.UseShellExecute = True})
            ElseIf System.IO.File.Exists(full) Then
                System.Diagnostics.Process.Start(New System.Diagnostics.ProcessStartInfo("explorer.exe", $"/select,""{full}""") With {.UseShellExecute = True})
            Else
                Throw New DirectoryNotFoundException("That folder does not exist yet. Save a prefab to it first.")
            End If
        End Sub

        ''' <summary>
        ''' Follows the same dispatcher rule as PickTexture, with the folder dialog as the picker.
        ''' </summary>
        Public Sub PickAssetFolder(current As String, chosen As Action(Of String)) Implements IEditorSession.PickAssetFolder
            'The native dialog must open on the UI thread.
            Dim host = Application.Current
            If host Is Nothing Then
                PickPath(Function() PickFolder(current), Sub(path) chosen(path))
                Return
            End If
            host.Dispatcher.BeginInvoke(CType(Sub() PickPath(Function() PickFolder(current), Sub(path) chosen(path)), Action))
        End Sub

        ''' <summary>The folder dialog, opening at <paramref name="current"/> when it exists; a
        ''' FolderPicker set on the session stands in for it. Nothing when cancelled.</summary>
        Private Function PickFolder(current As String) As String
            ' A FolderPicker delegate replaces the dialog completely, so no window is shown.
            If FolderPicker IsNot Nothing Then Return FolderPicker(current)
            Dim d As New Microsoft.Win32.OpenFolderDialog With {.Title = "Choose the assets folder"}
            ' A blank or missing start folder leaves the dialog at its own default location.
            If Not String.IsNullOrWhiteSpace(current) AndAlso Directory.Exists(current) Then d.InitialDirectory = current
            ' ShowDialog returns a nullable Boolean here, so only an explicit True counts as a
            ' choice.
            Return If(d.ShowDialog() = True, d.FolderName, Nothing)
        End Function
#End Region

#Region " Bake "
        ''' <summary>Chooses where a bake is written, once the licence
        ''' allows baking.</summary>
        Public Sub PickBakeOutput(chosen As Action(Of String)) Implements IEditorSession.PickBakeOutput
            ' The licence check runs before the save dialog opens.
            AppLicense.Current.Require("Baking textures")
            PickPath(Function() _viewModel.PickBakePath(), chosen)
        End Sub


        ''' <summary>Prepares an immutable edit snapshot on the UI thread.</summary>
        Private Function BakeSnapshot(entireScene As Boolean) As List(Of SceneNode)
            ' The entire-scene case returns the posed snapshot as it is. Otherwise the snapshot is
            ' cut down to the selected subtree plus the chain of ancestors above it.
            EnsureOpen()
            If _viewModel.Scene.IsEditing Then Throw New InvalidOperationException("Finish the active edit before baking.")
            Dim posed = PosedSnapshot()

            If entireScene Then Return posed
            Dim selected = _viewModel.Scene.SelectedNode
            If selected Is Nothing Then Throw New InvalidOperationException("Select an object or choose the entire scene.")
            'Map the live selection into the posed snapshot by identity. Compiling
            'the selected subtree in isolation would omit its ancestors' layers.
            Dim result As New List(Of SceneNode)()
            Dim capture As Func(Of SceneNode, Boolean) = Nothing
            ' capture searches depth first. It pushes each node onto result and pops it again when
            ' its subtree lacks the selection, so after a hit result holds the path from a root
            ' down to the selection, which is last.
            capture = Function(node)
                          result.Add(node)
                          If node.NodeId = selected.NodeId Then Return True
                          For Each child In node.Children
                              If capture(child) Then Return True
                          Next
                          result.RemoveAt(result.Count - 1)
                          Return False
                      End Function
            For Each root In posed
                If capture(root) Then Exit For
            Next
            If result.Count = 0 Then Throw New InvalidOperationException("The selected object is no longer in the scene.")
            ' A hidden ancestor hides the selection as well, so any hidden node on the path stops
            ' the bake.
            If result.Any(Function(node) Not node.IsVisible) Then Throw New InvalidOperationException("The selection is hidden. Show it before baking.")
            Dim subtree = result(result.Count - 1)
            ' The path is rebuilt from the selection upward. A non-primitive ancestor is reused as
            ' a Group with its other children cleared. A primitive ancestor becomes a new node
            ' with only its name, transform and skin pose. For root, group and selected, the
            ' result is root holding group holding selected.
            For index = result.Count - 2 To 0 Step -1
                Dim original = result(index)
                Dim wrapper As SceneNode
                If original.Kind = SceneNode.SceneNodeKind.Primitive Then
                    wrapper = New SceneNode(original.Name) With {.Transform = original.Transform, .SkinPose = original.SkinPose}
                Else
                    wrapper = original
                    wrapper.Kind = SceneNode.SceneNodeKind.Group
                    wrapper.Children.Clear()
                End If
                wrapper.Children.Add(subtree)
                subtree = wrapper
            Next
            Return New List(Of SceneNode)({subtree})
        End Function

        ''' <summary>
        ''' Compiles the bake snapshot without a cancellation token; GetBakeBounds uses this to
        ''' frame the bake.
        ''' </summary>
        Public Function BuildBakeScene(entireScene As Boolean) As CompiledScene
            Return SceneCompiler.Compile(BakeSnapshot(entireScene), CancellationToken.None)
        End Function

        ''' <summary>
        ''' An empty message means the bounds can be used. Any exception, including those from
        ''' BakeSnapshot, becomes a zero box with a message instead of propagating.
        ''' </summary>
        Public Function GetBakeBounds(entireScene As Boolean) As EditorBounds Implements IEditorSession.GetBakeBounds
            Try
                Dim bake = Me.BuildBakeScene(entireScene)
                Dim bounds = bake.LooseBounds
                ' An empty or invalid result is reported before the finiteness check, so it gets
                ' the 'no visible surface' message.
                If bake.PrimitiveNodeIds.Count = 0 OrElse Not bounds.IsValid() Then Return New EditorBounds(Vector3.Zero, Vector3.Zero, "There is no visible surface to bake.")
                If Not bounds.IsFinite Then Return New EditorBounds(Vector3.Zero, Vector3.Zero, "Choose a finite object or group to bake.")
                Return New EditorBounds(bounds.Min, bounds.Max, "")
            Catch ex As Exception
                Return New EditorBounds(Vector3.Zero, Vector3.Zero, "Cannot frame this bake: " & ex.Message)
            End Try
        End Function

        ''' <summary>
        ''' The licence check, the settings check, the output validation and the snapshot all run on
        ''' the calling thread before Task.Run, so their errors come from this call and not from the
        ''' task. Only compilation and baking run on the worker.
        ''' </summary>
        Public Function BakeAsync(settings As BakeSettings, manifestPath As String, progress As Action(Of Single), cancellation As CancellationToken) As Task(Of BakeResult) Implements IEditorSession.BakeAsync
            EnsureOpen()
            AppLicense.Current.Require("Baking textures")
            Dim checkedSettings = settings.Checked(True)
            DecalBaker.ValidateOutput(checkedSettings, manifestPath)
            Dim scene = Me.BakeSnapshot(checkedSettings.EntireScene)
            ' The linked token is cancelled when either the session's bake lifetime or the
            ' caller's token is cancelled. It is passed to both the compiler and the baker.
            Dim bakeCancellation = CancellationTokenSource.CreateLinkedTokenSource(_bakeLifetime.Token, cancellation)
            Return Task.Run(Function() DecalBaker.Bake(SceneCompiler.Compile(scene, bakeCancellation.Token), checkedSettings, manifestPath, bakeCancellation.Token, progress))
        End Function
#End Region

#Region " Animation "
        ''' <summary>True for a failure an import can confess to the user, as
        ''' opposed to a programming error that must propagate.</summary>
        Private Shared Function IsReadProblem(ex As Exception) As Boolean
            ' TypeOf also matches subclasses, so FileNotFoundException counts as an IOException
            ' and ArgumentNullException as an ArgumentException. Any other exception type returns
            ' False.
            Return TypeOf ex Is IOException OrElse
                   TypeOf ex Is InvalidDataException OrElse
                   TypeOf ex Is InvalidOperationException OrElse
                   TypeOf ex Is ArgumentException OrElse
                   TypeOf ex Is UnauthorizedAccessException OrElse
                   TypeOf ex Is NotSupportedException
        End Function

        ''' <summary>Prefers the clip's own name to the file's. A Mixamo clip
        ''' has a generic name that collides with every other Mixamo take.</summary>
        Private Shared Function ClipName(clip As RetargetedClip, file As String) As String
            ' A blank name, a name containing '|', or one starting with the checked prefix in any
            ' case is replaced by the file name without its extension, so 'Armature|Run' from
            ' walk.fbx becomes 'walk'.
            Return If(String.IsNullOrWhiteSpace(clip.Name) OrElse clip.Name.Contains("|"c) OrElse clip.Name.StartsWith("mixamo", StringComparison.OrdinalIgnoreCase), IO.Path.GetFileNameWithoutExtension(file), clip.Name)
        End Function

        Private Shared Function ToCharacter(draft As EditorCharacterDraft) As CharacterAsset
            ' A null draft raises ArgumentNullException, while a missing model raises an
            ' InvalidOperationException whose message is meant for the user.
            If draft Is Nothing Then Throw New ArgumentNullException(NameOf(draft))
            If String.IsNullOrWhiteSpace(draft.Model) Then Throw New InvalidOperationException("Choose the character's model file.")
            ' Missing clip or material lists become empty, and clip sources and the model path are
            ' made absolute. A Nothing material entry stays Nothing, while every other entry is
            ' switched to UV mapping.
            Dim clips = If(draft.Clips, Array.Empty(Of EditorClip)()).Select(Function(clip) New AnimationClip(clip.Name, Path.GetFullPath(clip.Source)))
            Dim materials = If(draft.Materials, Array.Empty(Of EditorMaterial)()).Select(Function(material) If(material Is Nothing, Nothing, WithUvMapping(ToMaterial(material))))
            Return New CharacterAsset(draft.Name, Path.GetFullPath(draft.Model), clips, materials, draft.SmoothAngle)
        End Function

#End Region

    End Class
End Namespace
