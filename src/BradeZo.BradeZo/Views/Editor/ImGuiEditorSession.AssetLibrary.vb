' Builds rigged characters from imported skinned meshes, picks which skinned mesh an imported
' animation goes on, exposes lights, cameras and bones of a pose to the editor, and runs the asset
' library. An animation import goes ImportAnimation → AnimationTarget → ClipPlayer.Load, then the
' scene applies the append as one edit through ApplyEdit. Prefab and material saves write through
' PrefabLibrary, then TraceThumbnail renders and writes the thumbnail on a background task that
' PendingThumbnail holds. Editing entry points call FinishOwnedEditAndRequireIdle before touching
' the scene. Thumbnails are read back through ReadAssetImage as RGBA bytes.
Imports BradeZo.MeshImport
Imports BradeZo.BradeZo.Core.Scene.SceneGraph
Imports BradeZo.BradeZo.Utils.IO
Imports BradeZo.BradeZo.ViewModels
Imports BradeZo.UiInterop
Imports System.IO
Imports System.Numerics
Imports System.Threading
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Media.Imaging

Namespace Views.Editor
Partial Public NotInheritable Class ImGuiEditorSession
    Implements IEditorSession, IDisposable

    ''' <summary>Image files larger than this get no thumbnail.</summary>
    Private Const MaximumThumbnailBytes As Long = 4 * 1024 * 1024

    ''' <summary>
    ''' Returns a new root holding a mesh child and a bone tree built from the imported joints, and
    ''' hands the mesh node back through the ByRef argument. The loop attaches each bone to
    ''' bones(parent) and inverts worldMatrices(parent), so every joint's parent index must come
    ''' before its own; otherwise the parent slot is still empty.
    ''' </summary>
    Friend Shared Function BuildCharacter(asset As MeshAsset, name As String, ByRef mesh As SceneNode) As SceneNode
        Dim imported = asset.Imported

        Dim joints = imported.Joints
        Dim characterRoot = New SceneNode(name)

        Dim identity = Matrix4x4.Identity
        Dim meshNode = New SceneNode(name & " mesh") With {
            .Kind = SceneNode.SceneNodeKind.Mesh,
            .MeshSource = asset.Source
        }
        meshNode.Transform.Scale = New Vector3(imported.UnitScale)
        characterRoot.Children.Add(meshNode)
        ' Joints are resolved through the mesh node's own matrix, so bones land in the same space
        ' as the mesh after its UnitScale.
        Dim transform = meshNode.Transform.ToMatrix() * identity

        Dim resolver As New JointPositionResolver(Nothing) With {.Transform = transform}
        Dim positions = joints.Select(AddressOf resolver.JointWorldPosition).ToArray()

        ' Scale is the diagonal of the joints' bounding box, used to make distance thresholds
        ' size-relative. Example: joints spanning (0,0,0) to (0.3,1.6,0.4) give √2.81 ≈ 1.68, so
        ' "same place" means closer than about 0.0017.
        Dim scale As Single = 0
        If positions.Length > 0 Then
            Dim minV = positions.Aggregate(AddressOf Vector3.Min)
            scale = (positions.Aggregate(AddressOf Vector3.Max) - minV).Length()
        End If

        ' No joints or all joints at one point would give 0; 1 keeps the thresholds and tip
        ' lengths non-zero.
        If scale <= 0.0F Then scale = 1.0F

        ' Indexed like joints; with zero joints both arrays are empty and the loop does not run.
        Dim bones(joints.Count - 1) As SceneNode

        Dim worldMatrices(joints.Count - 1) As Matrix4x4
        For i = 0 To joints.Count - 1
            Dim jointPosition = positions(i)
            Dim parentIndex = i
            ' Children are found by scanning every joint for this parent index, so the whole build
            ' is quadratic in the joint count.
            Dim childPositions = (From j In Enumerable.Range(0, joints.Count)
                                  Where joints(j).Parent = parentIndex
                                  Select positions(j)).ToList()
            Dim target As Vector3

            ' A bone aims at the mean of its children. When that mean falls on the joint itself,
            ' for example with two children placed symmetrically around it, the bone aims at the
            ' first child instead.
            If childPositions.Count > 0 Then
                Dim average = childPositions.Aggregate(Function(a As Vector3, b As Vector3) a + b) / childPositions.Count
                If Vector3.Distance(average, jointPosition) < 0.001F * scale Then
                    target = childPositions(0) ' collapsed to same place, point to first child
                Else
                    target = average
                End If
            End If

            ' Tip case: no children, or the chosen aim point still sits on the joint. The bone
            ' continues the parent-to-joint direction, or points along +Y for a root. Its length
            ' is half the parent distance but at least 2% of scale; a root gets 5%. Example:
            ' parent 0.2 away, scale 1.68 → max(0.1, 0.034) = 0.1.
            If childPositions.Count = 0 OrElse Vector3.Distance(target, jointPosition) < 0.001F * scale Then
                ' Tip joint: give it a small bone pointing away from the parent joint
                Dim parent = joints(i).Parent
                Dim direction = If(parent >= 0, jointPosition - positions(parent), Vector3.UnitY)
                If direction.LengthSquared() < 1.0E-12F Then direction = Vector3.UnitY
                Dim length = If(parent >= 0, MathF.Max(0.5F * Vector3.Distance(jointPosition, positions(parent)), 0.02F * scale), 0.05F * scale)
                target = jointPosition + Vector3.Normalize(direction) * length
            End If

            ' World placement of the bone is built from the joint position and its aim point;
            ' children later read it to derive their local matrices.
            worldMatrices(i) = SkeletonTemplates.Placement(jointPosition, target)

            Dim inversedParent As Matrix4x4
            ' Local = world × inverse(parent world) in System.Numerics row-vector order; roots use
            ' identity, so their local equals their world.
            Matrix4x4.Invert(If(joints(i).Parent >= 0, worldMatrices(joints(i).Parent), identity), inversedParent)

            Dim bone = New SceneNode(If(String.IsNullOrWhiteSpace(joints(i).Name), $"Joint {i + 1}", joints(i).Name)) With {
                    .Kind = SceneNode.SceneNodeKind.Bone,
                    .BoneLength = MathF.Max(Vector3.Distance(jointPosition, target), 0.0001F)
            }
            Dim problem As String = Nothing
            bone.Transform.TrySetMatrix(worldMatrices(i) * inversedParent, problem, False)

            If joints(i).Parent >= 0 Then
                bones(joints(i).Parent).Children.Add(bone)
            Else
                characterRoot.Children.Add(bone)
            End If

            bones(i) = bone
        Next

        ' Bone ids are stored in joint order, so joint index i maps to MeshJoints(i).
        meshNode.MeshJoints = (From bone In bones Select bone.NodeId).ToArray()

        mesh = meshNode
        Return characterRoot
    End Function

    ''' <summary>
    ''' Chooses the skinned mesh (a mesh with joints) to animate, in this order: a selected skinned
    ''' mesh; the skinned mesh whose joint list contains a selected bone; the first skinned mesh
    ''' found depth-first under the selection, the selection included; otherwise the only skinned
    ''' mesh in the scene. No candidate or several unresolved candidates throw with a message that
    ''' tells the user which.
    ''' </summary>
    Private Function AnimationTarget() As SceneNode
        Dim skinned As New List(Of SceneNode)
        Dim visitChild As Action(Of SceneNode) = Nothing
        visitChild = Sub(root As SceneNode)
                         If root.Kind = SceneNode.SceneNodeKind.Mesh AndAlso
                            root.MeshJoints.Length <> 0 Then skinned.Add(root)
                         For Each child In root.Children
                             visitChild(child)
                         Next
                     End Sub
        For Each root In _viewModel.Scene.RootNodes
            visitChild(root)
        Next

        Dim selected = _viewModel.Scene.SelectedNode
        If selected IsNot Nothing Then
            If selected.Kind = SceneNode.SceneNodeKind.Mesh AndAlso selected.MeshJoints.Length > 0 Then
                Return selected
            End If
            If selected.Kind = SceneNode.SceneNodeKind.Bone Then
                Dim owner = skinned.FirstOrDefault(Function(character) character.MeshJoints.Contains(selected.NodeId))
                If owner IsNot Nothing Then
                    Return owner
                End If
            End If
            Dim matches As New List(Of SceneNode)
            Dim collectMatches As Action(Of SceneNode) = Nothing
            collectMatches = Sub(node As SceneNode)
                                 If node.Kind = SceneNode.SceneNodeKind.Mesh AndAlso
                                    node.MeshJoints.Length > 0 Then matches.Add(node)
                                 For Each child In node.Children
                                     collectMatches(child)
                                 Next
                             End Sub
            collectMatches(selected)
            If matches.Count > 0 Then
                Return matches(0)
            End If
        End If

        If skinned.Count = 1 Then
            Return skinned(0)
        Else
            Throw New InvalidOperationException(If(skinned.Count = 0,
                     "Import a skeletal mesh first: an animation goes on a character's skeleton.",
                     "Select the character to animate (its mesh, its group or one of its bones)."))
        End If
    End Function

    ''' <summary>
    ''' Strips everything up to the last ':' or '|', then trims and lowercases. Example:
    ''' "Armature|Hips " → "hips", "rig:LeftArm" → "leftarm"; a name without either separator is
    ''' only trimmed and lowercased.
    ''' </summary>
    Private Shared Function Bare(name As String) As String
        Dim prefix = Math.Max(name.LastIndexOf(":"c), name.LastIndexOf("|"c))
        Return (If(prefix < 0, name,
                   name.Substring(prefix + 1))
               ).Trim().ToLowerInvariant()
    End Function

    ''' <summary>
    ''' Retargets the clip file onto the chosen character's mesh asset and appends it after the
    ''' latest timeline strip. Example: strips ending at 2.5 s and 4 s place the new clip at 4 s,
    ''' and no strips place it at 0.
    ''' </summary>
    Public Sub ImportAnimation(path As String) Implements IEditorSession.ImportAnimation
        FinishOwnedEditAndRequireIdle()
        Dim target = AnimationTarget()
        Dim asset = MeshAsset.Load(target.MeshSource)
        Dim clipSource = System.IO.Path.GetFullPath(path)
        Dim retargeted = ClipPlayer.Load(asset, clipSource)
        Dim clipLabel = ClipName(retargeted, clipSource)
        Dim startTime = If(target.MeshStrips.Length <> 0, target.MeshStrips.Max(Function(strip) strip.[End]), 0.0F)
        ' The state object carries everything AppendClip needs, because ApplyEdit takes only the
        ' method.
        Dim appending As New AnimationImportState With {.Target = target, .ClipLabel = clipLabel, .ClipSource = clipSource, .StartTime = startTime, .Retargeted = retargeted, .Session = Me}
        _viewModel.Scene.ApplyEdit(AddressOf appending.AppendClip)
        _viewModel.StatusText = String.Format("Added the animation '{0}' ({1:0.##} s) to '{2}', on the timeline at {3:0.##} s: ",
                                              clipLabel, retargeted.Duration, target.Name, startTime) &
                                String.Format("{0} of its {1} joints matched by name.", retargeted.Matched, asset.Imported.Joints.Count)
    End Sub

#Region "Change scene objects"

    ''' <summary>
    ''' Lights and cameras without stored settings fall back to defaults; a light defaults to a
    ''' point light. Any other kind has no settings.
    ''' </summary>
    Private Shared Function ObjectValuesOf(node As SceneNode) As Single()
        If node.Kind = SceneNode.SceneNodeKind.Light Then
            Return If(node.ObjectValues, SceneObjects.DefaultLight(LightKind.Point))
        ElseIf node.Kind = SceneNode.SceneNodeKind.Camera Then
            Return If(node.ObjectValues, SceneObjects.DefaultCamera())
        Else
            Return Array.Empty(Of Single)()
        End If
    End Function

    ''' <summary>
    ''' Lists each visible light and camera in the pose with its world position and unit axes.
    ''' Lights aim down their local -Y with +Z up; cameras aim along +Z with +Y up. A node whose
    ''' transform collapses either axis, for example a zero scale, is left out, since normalising it
    ''' would fail. Cameras are reported with kind 3, lights with the kind stored in their settings.
    ''' </summary>
    Private Function ReadSceneObjects(pose As PoseState, selected As SceneNode) As EditorSceneObject()
        Dim objects = New List(Of EditorSceneObject)()
        For Each node In pose.Parents.Keys
            If IsSceneObject(node) AndAlso node.IsVisible Then
                Dim world = pose.World(node)
                Dim values = ObjectValuesOf(node)
                Dim isLight = node.Kind = SceneNode.SceneNodeKind.Light
                Dim forward = Vector3.TransformNormal(If(isLight, -Vector3.UnitY, Vector3.UnitZ), world)
                Dim up = Vector3.TransformNormal(If(isLight, Vector3.UnitZ, Vector3.UnitY), world)
                If Not (forward.LengthSquared() < 1.0E-20F) AndAlso Not (up.LengthSquared() < 1.0E-20F) Then
                    objects.Add(New EditorSceneObject(
                                node.NodeId,
                                If(String.IsNullOrWhiteSpace(node.Name), "Unnamed", node.Name),
                                If(isLight, CInt(values(SceneObjects.LightKindAt)), 3),
                                world.Translation,
                                Vector3.Normalize(forward),
                                Vector3.Normalize(up),
                                selected IsNot Nothing AndAlso node.NodeId = selected.NodeId,
                                values))
                End If
            End If
        Next

        Return objects.ToArray()
    End Function

    ''' <summary>Change the selected light or camera: its transform stays the owner's.</summary>
    Public Sub SetObjectValues(values As Single()) Implements IEditorSession.SetObjectValues
        ' The settings array is stored as given after validation; the node's transform is not
        ' touched.
        Dim node = CurrentNode()
        If Not IsSceneObject(node) Then Throw New InvalidOperationException("Select a light or a camera.")

        Dim problem = If(values Is Nothing,
                         "A light or camera has eight finite settings.",
                         SceneObjects.ValidationError(node.Kind, values))
        If problem IsNot Nothing Then Throw New ArgumentException(problem, NameOf(values))

        node.ObjectValues = values
    End Sub

    ''' <summary>Add a light/camera node under <paramref name="parent"/>.</summary>
    Private Sub CreateSceneObject(parent As SceneNode, kind As String)
        Dim scene = _viewModel.Scene
        Dim label = If(kind = "camera", "Camera",
                   If(kind = "light_spot", "Spot light",
                   If(kind = "light_sun", "Sun light", "Point light")))
        Dim creator As New LightOrCameraCreator With {.ViewModel = scene, .Parent = parent, .Name = label, .Kind = kind}
        scene.ApplyEdit(AddressOf creator.CreateCameraOrLight)
        _viewModel.StatusText = "Created '" & label & "' inside '" &
                         parent.Name & "'. The still renderer (File > Render) uses it."
    End Sub

    ''' <summary>
    ''' Lists every bone in the pose with its head at the world origin of the bone and its tail at
    ''' local (0, BoneLength, 0), so bones point along their local +Y. When the IK target id is set
    ''' but not found in the pose, the IK flag stays true while the target fields stay empty and
    ''' zero.
    ''' </summary>
    Private Function ReadBones(pose As PoseState, selected As SceneNode) As EditorBone()
        Dim bones = New List(Of EditorBone)()
        For Each node In pose.Parents.Keys
            If node.Kind <> SceneNode.SceneNodeKind.Bone Then Continue For

            ' Where the bone stands in the pose.
            Dim world = pose.World(node)

            Dim target = If(node.IkTarget = Guid.Empty, Nothing, pose.Find(node.IkTarget))
            bones.Add(New EditorBone(
                        node.NodeId,
                        world.Translation,
                        Vector3.Transform(New Vector3(0, node.BoneLength, 0), world),
                        selected IsNot Nothing AndAlso node.NodeId = selected.NodeId,
                        node.IkTarget <> Guid.Empty) With {
                    .TargetId = If(target Is Nothing, Guid.Empty, target.NodeId),
                    .Target = If(target Is Nothing, Vector3.Zero, pose.World(target).Translation),
                    .TargetSelected = target IsNot Nothing AndAlso
                                      selected IsNot Nothing AndAlso target.NodeId = selected.NodeId
                })
        Next

        Return bones.ToArray()
    End Function

#End Region

#Region "Thumbnails"

    ''' <summary>The detached thumbnail trace.</summary>
    Friend Property PendingThumbnail As Task

    Friend Property FolderPicker As Func(Of String, String)

#End Region

#Region "The current project asset folder"

    ''' <summary>
    ''' Gets the project-side asset folder, or empty when the project has no file.
    ''' </summary>
    Private Function ProjectAssetFolder() As String
        ' Empty for a project that was never saved; otherwise a folder beside the project file.
        Dim projectFile = _viewModel.CurrentFilePath
        Return If(String.IsNullOrWhiteSpace(projectFile), "", Path.Combine(Path.GetDirectoryName(path:=Path.GetFullPath(projectFile)), ProjectAssetFolderName))
    End Function

#End Region

#Region "Asset library"

    ''' <summary>
    ''' Loads the user folder first, then the project folder only when it is a different path,
    ''' compared case-insensitively on full paths, so the same folder is never listed twice. A null
    ''' user folder is reported as "".
    ''' </summary>
    Public Function ListAssets(userFolder As String) As EditorAssetList Implements IEditorSession.ListAssets
        Dim assets = New List(Of EditorAsset)()
        Dim projectFolder = ProjectAssetFolder()
        Dim listing As New AssetListingState(Nothing) With {.Assets = assets}
        Dim load = Sub(folder As String, isProject As Boolean) listing.LoadAssets(folder, isProject)
        load(userFolder, False)
        If projectFolder.Length > 0 Then
            If Not String.Equals(Path.GetFullPath(projectFolder),
                                 If(String.IsNullOrWhiteSpace(userFolder), "", Path.GetFullPath(userFolder)),
                                 StringComparison.OrdinalIgnoreCase) Then
                load(projectFolder, True)
            End If
        End If
        Return New EditorAssetList(If(userFolder, ""), projectFolder, assets)
    End Function

    ''' <summary>
    ''' Returns Nothing for a missing file, a file over 4 MiB, an image outside 1–512 pixels per
    ''' side, or any of the listed read and decode failures; at most 512 × 512 × 4 = 1,048,576 bytes
    ''' are allocated. OnLoad caching lets the stream close before the pixels are used, and the
    ''' sharing flags let other writers and deleters keep the file open.
    ''' </summary>
    Public Function ReadAssetImage(imagePath As String) As EditorImage Implements IEditorSession.ReadAssetImage
        Try
            Dim file = New FileInfo(imagePath)
            If Not file.Exists OrElse file.Length > MaximumThumbnailBytes Then
                Return Nothing
            End If
            Using stream = New FileStream(imagePath, FileMode.Open, FileAccess.Read, FileShare.Read Or FileShare.Write Or FileShare.Delete)
                Dim frame As BitmapSource = BitmapDecoder.Create(stream, BitmapCreateOptions.PreservePixelFormat, BitmapCacheOption.OnLoad).Frames(0)
                If frame.PixelWidth < 1 OrElse frame.PixelHeight < 1 OrElse frame.PixelWidth > 512 OrElse frame.PixelHeight > 512 Then
                    Return Nothing
                End If
                Dim converted = New FormatConvertedBitmap(frame, PixelFormats.Bgra32, Nothing, 0.0)
                Dim pixels(frame.PixelWidth * frame.PixelHeight * 4 - 1) As Byte
                converted.CopyPixels(pixels, frame.PixelWidth * 4, 0)
                ' The buffer is BGRA; swapping bytes 0 and 2 of each pixel yields RGBA.
                For index = 0 To pixels.Length - 1 Step 4
                    Dim blue = pixels(index)
                    pixels(index) = pixels(index + 2)
                    pixels(index + 2) = blue
                Next
                Return New EditorImage(frame.PixelWidth, frame.PixelHeight, pixels)
            End Using
        Catch ex As Exception When TypeOf ex Is IOException OrElse
                                   TypeOf ex Is UnauthorizedAccessException OrElse
                                   TypeOf ex Is NotSupportedException OrElse
                                   TypeOf ex Is FileFormatException OrElse
                                   TypeOf ex Is ArgumentException OrElse
                                   TypeOf ex Is InvalidOperationException
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Saves any non-root node with its world matrix, naming it after the node when no name is
    ''' given. The status shows the prefab's folder name. The thumbnail is rendered from the prefab
    ''' as reloaded from disk; a prefab that fails to compile keeps the saved file and status but
    ''' gets no thumbnail.
    ''' </summary>
    Public Sub SavePrefab(nodeId As Guid, folder As String, name As String) Implements IEditorSession.SavePrefab
        FinishOwnedEditAndRequireIdle()
        Dim node = Find(_viewModel.Scene.RootNodes, nodeId)
        If node Is Nothing OrElse _viewModel.Scene.IsRoot(node) Then
            Throw New InvalidOperationException("Choose an object to save as a prefab.")
        End If
        If String.IsNullOrWhiteSpace(folder) Then
            Throw New InvalidOperationException("Save the project first to give it an asset library.")
        End If
        Dim prefabFile = PrefabLibrary.Save(folder, If(String.IsNullOrWhiteSpace(name), node.Name, name), node, _viewModel.Scene.GetWorldMatrix(node))
        _viewModel.StatusText = String.Format("Saved prefab '{0}'.", Path.GetFileName(Path.GetDirectoryName(prefabFile)))
        Try
            Dim scene = SceneCompiler.Compile(New SceneNode() {PrefabLibrary.Load(prefabFile)}, CancellationToken.None)
            TraceThumbnail(prefabFile, Function(size As Integer) Core.Rendering.Output.PrefabThumbnail.Render(scene, size))
        Catch ex As SceneCompilationException
            ' A prefab that does not compile gets no thumbnail.
            Return
        End Try
    End Sub

    Private Sub TraceThumbnail(assetFile As String, render As Func(Of Integer, Byte()))
        ' Each call replaces the held task; an earlier render keeps running and is not awaited
        ' here, and any exception stays inside its task.
        PendingThumbnail = Task.Run(Sub() WriteThumbnail(render, assetFile))
    End Sub

    ''' <summary>
    ''' Renders the asset at the thumbnail size and writes it beside the asset as a PNG. A render
    ''' with nothing to frame leaves the old thumbnail in place.
    ''' </summary>
    Private Shared Sub WriteThumbnail(render As Func(Of Integer, Byte()), assetFile As String)
        ' Thumbnails are square, the default size on each side.
        Dim size = Core.Rendering.Output.PrefabThumbnail.DefaultSize
        Dim pixels = render(size)
        If pixels Is Nothing Then Return
        PrefabLibrary.WriteThumbnail(assetFile, Core.Rendering.Output.PrefabThumbnail.EncodePng(pixels, size, size))
    End Sub

    Private Shared Function ToEditorMaterial(material As SurfaceMaterial) As EditorMaterial
        ' The mapping enum travels as its integer value.
        Return New EditorMaterial(material.Color, material.Metallic, material.Roughness, material.Emission,
                                  CInt(material.Mapping), material.Tiling, material.NormalStrength) With {
            .Maps = material.Maps(),
            .Transmission = material.Transmission,
            .RefractiveIndex = material.RefractiveIndex,
            .HeightAmount = material.HeightAmount,
            .HeightMid = material.HeightMid,
            .UvScale = material.UvScale,
            .UvOffset = material.UvOffset,
            .UvRotation = material.UvRotation
        }
    End Function

    Public Function ReadMaterialAsset(materialPath As String) As EditorMaterial Implements IEditorSession.ReadMaterialAsset
        Return ToEditorMaterial(PrefabLibrary.LoadMaterial(materialPath))
    End Function

    Public Sub SaveMaterialAsset(folder As String, name As String, material As EditorMaterial, replacePath As String) Implements IEditorSession.SaveMaterialAsset
        ' Replacing an existing file needs no folder; a new material does, and its name defaults
        ' to "Material".
        If String.IsNullOrEmpty(replacePath) AndAlso String.IsNullOrWhiteSpace(folder) Then
            Throw New InvalidOperationException("Save the project first to give it an asset library.")
        End If
        StoreMaterial(folder, If(String.IsNullOrWhiteSpace(name), "Material", name), ToMaterial(material), replacePath)
    End Sub

    Public Sub SaveNodeMaterial(nodeId As Guid, folder As String, name As String) Implements IEditorSession.SaveNodeMaterial
        FinishOwnedEditAndRequireIdle()
        Dim node = Find(_viewModel.Scene.RootNodes, nodeId)
        ' Only primitives carry a material that can be saved here.
        If node Is Nothing OrElse node.Kind <> SceneNode.SceneNodeKind.Primitive Then
            Throw New InvalidOperationException("Choose a primitive whose material to save.")
        End If
        If String.IsNullOrWhiteSpace(folder) Then
            Throw New InvalidOperationException("Save the project first to give it an asset library.")
        End If
        StoreMaterial(folder, If(String.IsNullOrWhiteSpace(name), node.Name, name), node.Material, Nothing)
    End Sub

    Private Sub StoreMaterial(folder As String, name As String, material As SurfaceMaterial, replacePath As String)
        ' An empty replace path becomes Nothing, so a new material file is created.
        Dim materialFile = PrefabLibrary.SaveMaterial(folder, name, material, If(String.IsNullOrEmpty(replacePath), Nothing, replacePath))
        _viewModel.StatusText = String.Format("Saved material '{0}'.", Path.GetFileName(Path.GetDirectoryName(materialFile)))
        ' The swatch is rendered from the file as saved and reloaded on this thread, so the
        ' background render works on its own copy.
        Dim swatchMaterial = PrefabLibrary.LoadMaterial(materialFile)
        TraceThumbnail(materialFile, Function(size As Integer) Core.Rendering.Output.PrefabThumbnail.MaterialSwatch(swatchMaterial, size))
    End Sub

#End Region

End Class
End Namespace
