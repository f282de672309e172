' Manages character assets for the editor and exposes license status and license actions. A
' character can start as a draft from a model file, a saved library file or a mesh already in the
' scene. Drafts are turned into a CharacterAsset with ToCharacter and loaded with MeshAsset.Load.
' Dressed then turns the asset into a scene group with a mesh node; that group is posed and
' compiled to render previews or to measure bounds. The only shared mutable state shown is the
' preview framing cache, which _framingGate guards. License calls go straight to
' AppLicense.Current.
Imports System.IO
Imports System.Numerics
Imports BradeZo.BradeZo.Core.Rendering.Materials
Imports BradeZo.BradeZo.Core.Rendering.Output
Imports BradeZo.BradeZo.Core.Scene.SceneGraph
Imports BradeZo.BradeZo.Utils
Imports BradeZo.BradeZo.Utils.IO
Imports BradeZo.BradeZo.Utils.Math
Imports BradeZo.BradeZo.ViewModels
Imports BradeZo.BradeZo.Licensing
Imports BradeZo.UiInterop
Imports System.Diagnostics
Imports System.Threading
Imports Microsoft.Win32
Imports BradeZo.BradeZo.Core.Scene

Namespace Views.Editor

    Partial Public NotInheritable Class ImGuiEditorSession
        Implements IEditorSession, IDisposable

        Private ReadOnly _playClock As New Stopwatch
        Private _editBoneLength As Single = 1.0F
        Private ReadOnly _bakeLifetime As New CancellationTokenSource
        ''' <summary>
        ''' Guards _framingKey and _framing as a pair, so a reader never gets one character's key
        ''' matched with another character's bounds.
        ''' </summary>
        Private ReadOnly _framingGate As New Object
        ''' <summary>
        ''' Starts empty, which no real key can equal, because every key is formatted with two '|'
        ''' separators; the first preview therefore always computes its framing.
        ''' </summary>
        Private _framingKey As String = ""
        Private ReadOnly _gesture As New EditGestureSession
        Private _previewDiagnostic As String = ""

        ''' <summary>
        ''' Clip durations and matched counts are reset to zero with no message, since they are only
        ''' known after loading. Null material slots stay Nothing so that slot positions keep their
        ''' indexes.
        ''' </summary>
        Private Shared Function ToDraft(character As CharacterAsset) As EditorCharacterDraft
            Return New EditorCharacterDraft(character.Name, character.Model,
                                            character.Clips.Select(Function(clip) New EditorClip(clip.Name, clip.Source, 0.0F, 0, "")).ToArray(),
                                            character.Materials.Select(Function(m) If(m IsNot Nothing, ToEditorMaterial(m), Nothing)).ToArray(),
                                            character.SmoothAngle)
        End Function

        ''' <summary>
        ''' Seeds a clip only when the model carries an embedded clip and a skeleton. The clip name
        ''' falls back to the file name when blank. Materials start empty and the smooth angle
        ''' starts at zero.
        ''' </summary>
        Public Function NewCharacterDraft(modelPath As String) As EditorCharacterDraft Implements IEditorSession.NewCharacterDraft
            Dim asset = MeshAsset.Load(modelPath)
            Dim name = System.IO.Path.GetFileNameWithoutExtension(asset.Source)
            Dim clips = Array.Empty(Of EditorClip)()
            If asset.Imported.Clip IsNot Nothing AndAlso asset.Imported.Joints.Count > 0 Then
                Dim retargeted = ClipPlayer.Load(asset, asset.Source)
                clips = {New EditorClip(If(String.IsNullOrWhiteSpace(asset.Imported.Clip.Name), name, asset.Imported.Clip.Name), asset.Source, retargeted.Duration, retargeted.Matched, "")}
            End If
            Return New EditorCharacterDraft(name, asset.Source, clips, Array.Empty(Of EditorMaterial)(), 0.0F)
        End Function

        Public Function AddCharacterAnimation(draft As EditorCharacterDraft, path As String) As EditorCharacterDraft Implements IEditorSession.AddCharacterAnimation
            ' Loads the model through ToCharacter(draft).Model, so the clip is retargeted against
            ' the same model the saved character will use.
            Dim asset = MeshAsset.Load(ToCharacter(draft).Model)
            ' The path is made absolute so the stored clip source does not depend on the current
            ' directory.
            Dim fullPath = System.IO.Path.GetFullPath(path)
            Dim retargeted = ClipPlayer.Load(asset, fullPath)
            ' A null clip list counts as empty. The new clip is appended and a new draft is
            ' returned; the input draft is left unchanged.
            Dim clips = If(draft.Clips, Array.Empty(Of EditorClip)()).Append(New EditorClip(ClipName(retargeted, fullPath), fullPath, retargeted.Duration, retargeted.Matched, "")).ToArray()
            Return New EditorCharacterDraft(draft.Name, draft.Model, clips, draft.Materials, draft.SmoothAngle)
        End Function

        Public Function InspectCharacter(draft As EditorCharacterDraft) As EditorCharacterInfo Implements IEditorSession.InspectCharacter
            Dim closure As New InspectClosure()
            ' A null draft fails fast, before any file is touched.
            If draft Is Nothing Then Throw New ArgumentNullException(NameOf(draft))
            Dim clips = If(draft.Clips, Array.Empty(Of EditorClip)())
            Try
                closure.Asset = MeshAsset.Load(draft.Model)
            Catch ex As Exception When IsReadProblem(ex)
                ' Only exceptions accepted by IsReadProblem are turned into a result: an empty
                ' summary, the error message, no slots, and every clip flagged as unreadable. Any
                ' other exception propagates.
                Return New EditorCharacterInfo("", ex.Message, Array.Empty(Of EditorMeshSlot)(),
                                               clips.Select(Function(clip) New EditorClip(clip.Name, clip.Source, 0.0F, 0, "The model cannot be read.")).ToArray())
            End Try
            closure.EditorMaterials = If(draft.Materials, Array.Empty(Of EditorMaterial)())
            ' Gives one slot per distinct triangle material index, in ascending order. For
            ' example, triangle materials {2,0,2,1} give slots 0, 1, 2.
            Dim slots = closure.Asset.Imported.TriangleMaterials.Distinct().OrderBy(Function(slot) slot).Select(New Func(Of Integer, EditorMeshSlot)(AddressOf closure.CreateMeshSlot)).ToArray()
            Dim loaded = clips.Select(New Func(Of EditorClip, EditorClip)(AddressOf closure.LoadClip)).ToArray()
            Dim summary = String.Format("{0:N0} triangles, {1} joints, {2} material(s)", closure.Asset.TriangleCount, closure.Asset.Imported.Joints.Count, closure.Asset.Materials.Length)
            ' A model with zero joints still gets its summary, but the warning explains why its
            ' clips cannot play.
            Return New EditorCharacterInfo(summary, If(closure.Asset.Imported.Joints.Count = 0, "The model has no skeleton: it cannot play animations.", ""), slots, loaded)
        End Function

        ''' <summary>
        ''' Returns the character's group and hands back its mesh node through the ByRef mesh
        ''' argument. Callers read that node for its strips or use it as the insertion target.
        ''' </summary>
        Private Shared Function Dressed(character As CharacterAsset, asset As MeshAsset, ByRef mesh As SceneNode, playing As Integer) As SceneNode
            Dim meshNode As SceneNode = Nothing
            Dim group = BuildCharacter(asset, If(String.IsNullOrWhiteSpace(character.Name), System.IO.Path.GetFileNameWithoutExtension(asset.Source), character.Name), meshNode)
            meshNode.MeshClips = character.Clips
            ' The material array is sized to the model, not to the character. With 3 model slots
            ' and 5 saved materials only the first 3 are copied; with 2 saved materials the third
            ' slot stays Nothing.
            Dim materials(asset.Materials.Length - 1) As SurfaceMaterial
            Array.Copy(character.Materials, materials, System.Math.Min(character.Materials.Length, materials.Length))
            meshNode.MeshMaterials = materials
            meshNode.MeshSmoothAngle = character.SmoothAngle
            ' An index of -1, an index past the last clip, or a model with no joints leaves the
            ' node without a strip.
            If playing >= 0 AndAlso playing < character.Clips.Length AndAlso meshNode.MeshJoints.Length > 0 Then
                Dim retargeted = ClipPlayer.Load(asset, character.Clips(playing).Source)
                ' The strip length has a floor of 0.01 so a zero-length clip still gives a usable
                ' range for framing samples.
                meshNode.MeshStrips = {New ClipStrip(playing, 0.0F, MathF.Max(retargeted.Duration, 0.01F), 0.0F, 1.0F, False, False)}
            End If
            mesh = meshNode
            Return group
        End Function

        Public Function RenderCharacterPreview(draft As EditorCharacterDraft, clip As Integer, time As Single, size As Integer) As EditorImage Implements IEditorSession.RenderCharacterPreview
            ' Only sizes from 8 to 1024 inclusive are accepted. A time that is NaN or infinite is
            ' treated as 0, and a negative time is clamped to 0 below.
            If size < 8 OrElse size > 1024 Then Throw New ArgumentOutOfRangeException(NameOf(size))
            If Not Single.IsFinite(time) Then time = 0.0F
            Dim character = ToCharacter(draft)
            Dim asset = MeshAsset.Load(character.Model)
            Dim mesh As SceneNode = Nothing
            Dim group = Dressed(character, asset, mesh, clip)
            ' Framing covers the whole clip, not just the requested time, so the camera stays
            ' steady while the preview scrubs.
            Dim framing = CharacterFraming(character, group, mesh)
            Dim posed = AnimationPose.Apply(New List(Of SceneNode) From {group}, MathF.Max(0.0F, time))
            Dim pixels = PrefabThumbnail.Render(SceneCompiler.Compile(posed, CancellationToken.None), framing, size)
            If pixels IsNot Nothing Then Return New EditorImage(size, size, pixels)
            ' Nothing is returned when the thumbnail renderer produced no pixels.
            Return Nothing
        End Function

        Private Function CharacterFraming(character As CharacterAsset, group As SceneNode, mesh As SceneNode) As BoundingBox
            Dim strip = If(mesh.MeshStrips.Length > 0, mesh.MeshStrips(0), Nothing)
            ' The key includes the model's last write time in ticks, so rewriting the model file
            ' invalidates the cache. It also includes the playing clip's source, because a
            ' different clip can sweep a different volume.
            Dim key = String.Format("{0}|{1}|{2}", character.Model, File.GetLastWriteTimeUtc(character.Model).Ticks, If(strip Is Nothing, "", character.Clips(strip.Clip).Source))
            SyncLock _framingGate
                If key = _framingKey Then Return _framing
            End SyncLock
            ' Bounds are computed outside the lock. Two concurrent callers may both compute them
            ' for the same key; the last one to store wins.
            Dim bounds = BoundingBox.Empty
            Dim samples = If(strip Is Nothing, 1, 9)
            For sample = 0 To samples - 1
                ' Nine evenly spaced samples include both ends. A 2-second strip samples at 0,
                ' 0.25, … 2. The If operator short-circuits, so the division by samples - 1 is
                ' never evaluated when only one sample is taken.
                Dim time = If(strip Is Nothing, 0.0F, strip.Length * sample / (samples - 1))
                ' Each sample poses a deep clone, so posing never alters the group that the
                ' preview later poses again.
                Dim posed = AnimationPose.Apply(New List(Of SceneNode) From {group.DeepClone(True)}, time)
                Dim sampleBounds = PrefabThumbnail.Bounds(SceneCompiler.Compile(posed, CancellationToken.None))
                If sampleBounds.IsValid() AndAlso sampleBounds.IsFinite Then
                    bounds = If(bounds.IsValid(), BoundingBox.Union(bounds, sampleBounds), sampleBounds)
                End If
            Next
            If bounds.IsValid() Then
                Dim extent = bounds.Max - bounds.Min
                ' Pads by 3% of the box diagonal. An extent of (2,4,4) has length 6, so the box
                ' grows by 0.18. Invalid bounds are stored and returned without padding.
                bounds = bounds.Expanded(extent.Length() * 0.03F)
            End If
            SyncLock _framingGate
                _framingKey = key
                _framing = bounds
            End SyncLock
            Return bounds
        End Function

        Public Function ReadCharacterAsset(path As String) As EditorCharacterDraft Implements IEditorSession.ReadCharacterAsset
            Return ToDraft(CharacterLibrary.Load(path))
        End Function

        Public Sub SaveCharacterAsset(folder As String, draft As EditorCharacterDraft, replacePath As String) Implements IEditorSession.SaveCharacterAsset
            Dim renderer As New CharacterThumbnailRenderer()
            ' A save needs either an existing file to replace or a library folder to write into.
            If String.IsNullOrEmpty(replacePath) AndAlso String.IsNullOrWhiteSpace(folder) Then
                Throw New InvalidOperationException("Save the project first to give it an asset library.")
            End If
            Dim character = ToCharacter(draft)
            Dim saved = CharacterLibrary.Save(folder, character, If(String.IsNullOrEmpty(replacePath), Nothing, replacePath))
            _viewModel.StatusText = String.Format("Saved character '{0}'.", character.Name)
            ' The thumbnail is rendered from the file as reloaded after saving, so it shows what
            ' was actually written.
            renderer.CharacterAsset = CharacterLibrary.Load(saved)
            TraceThumbnail(saved, New Func(Of Integer, Byte())(AddressOf renderer.RenderCharacter))
        End Sub

        Public Function CharacterFromMesh(nodeId As Guid) As EditorCharacterDraft Implements IEditorSession.CharacterFromMesh
            Dim node = Find(_viewModel.Scene.RootNodes, nodeId)
            ' When a group is selected, only its direct children are searched, and the first mesh
            ' child is used.
            If node IsNot Nothing AndAlso node.Kind <> SceneNode.SceneNodeKind.Mesh Then
                node = node.Children.FirstOrDefault(Function(child) child.Kind = SceneNode.SceneNodeKind.Mesh)
            End If
            If node Is Nothing OrElse String.IsNullOrEmpty(node.MeshSource) Then
                Throw New InvalidOperationException("Select an imported mesh, or the group holding it.")
            End If
            Dim parent = ParentOf(_viewModel.Scene.RootNodes, node)
            ' The name comes from the enclosing group unless that group is the scene root, in
            ' which case the mesh's own name is used.
            Dim name = If(parent IsNot Nothing AndAlso Not _viewModel.Scene.IsRoot(parent), parent.Name, node.Name)
            Return New EditorCharacterDraft(name, node.MeshSource,
                                            node.MeshClips.Select(Function(clip) New EditorClip(clip.Name, clip.Source, 0.0F, 0, "")).ToArray(),
                                            node.MeshMaterials.Select(Function(m) If(m IsNot Nothing, ToEditorMaterial(m), Nothing)).ToArray(),
                                            node.MeshSmoothAngle)
        End Function

        ''' <summary>
        ''' Searches depth-first and returns the first node whose direct Children contain the
        ''' target. It returns Nothing for root-level nodes and for nodes not in the tree.
        ''' </summary>
        Private Shared Function ParentOf(nodes As IEnumerable(Of SceneNode), target As SceneNode) As SceneNode
            For Each node In nodes
                If node.Children.Contains(target) Then Return node
                Dim found = ParentOf(node.Children, target)
                If found IsNot Nothing Then Return found
            Next
            Return Nothing
        End Function

        Public Sub PickModelFile(chosen As Action(Of String)) Implements IEditorSession.PickModelFile
            PickPath(Function() _viewModel.PickModelPath(), chosen)
        End Sub

        Public Sub PickAnimationFile(chosen As Action(Of String)) Implements IEditorSession.PickAnimationFile
            PickPath(Function() _viewModel.PickAnimationPath(), chosen)
        End Sub

        Private Sub PlaceCharacter(characterFile As String, parent As SceneNode, worldPoint As Vector3?)
            Dim insertion As New NodeInsertion()
            insertion.Owner = Me
            insertion.Destination = parent
            Dim character = CharacterLibrary.Load(characterFile)
            Dim asset = MeshAsset.Load(character.Model)
            insertion.Target = Nothing
            ' A character with clips starts playing its first clip; -1 tells Dressed to add no
            ' strip.
            insertion.Placed = Dressed(character, asset, insertion.Target, If(character.Clips.Length > 0, 0, -1))
            insertion.SceneView = _viewModel.Scene
            If worldPoint.HasValue Then
                Dim inverse As Matrix4x4
                ' The drop point is converted into the destination's local space, or into the
                ' default parent's space when there is no destination. If the matrix cannot be
                ' inverted, no offset is applied.
                If Matrix4x4.Invert(insertion.SceneView.GetWorldMatrix(If(insertion.Destination, insertion.SceneView.GetDefaultParent())), inverse) Then
                    Dim localPoint = Vector3.Transform(worldPoint.Value, inverse)
                    Dim bounds = PrefabThumbnail.Bounds(SceneCompiler.Compile(New SceneNode() {insertion.Placed}, CancellationToken.None))
                    ' Uses the bottom centre of the character's bounds as its footing. Bounds from
                    ' (-1,0,-1) to (1,2,3) give a footing of (0,0,1), so the character's base
                    ' centre lands on the drop point. Invalid bounds fall back to the origin.
                    Dim footing = If(bounds.IsValid() AndAlso bounds.IsFinite, New Vector3((bounds.Min.X + bounds.Max.X) * 0.5F, bounds.Min.Y, (bounds.Min.Z + bounds.Max.Z) * 0.5F), Vector3.Zero)
                    insertion.Placed.Transform.Position += localPoint - footing
                End If
            End If
            ' The insertion runs through ApplyEdit.
            insertion.SceneView.ApplyEdit(AddressOf insertion.InsertAndFit)
            _viewModel.StatusText = String.Format("Placed character '{0}'", insertion.Placed.Name) & If(character.Clips.Length = 0, ".", String.Format(" playing '{0}'; its other animations are in its inspector, to place on the timeline.", character.Clips(0).Name))
        End Sub

        Public Function ReadLicense() As EditorLicense Implements IEditorSession.ReadLicense
            Dim result As EditorLicense
            Dim current = AppLicense.Current
            Dim status = current.Status
            ' Without a detailed status the state is derived: "NotConfigured" when unconfigured,
            ' otherwise "Active" or "NotActivated" depending on IsLicensed. With a status, the
            ' state is its enum name.
            Dim state = If(status Is Nothing, If(current.IsConfigured, If(current.IsLicensed, "Active", "NotActivated"), "NotConfigured"), status.State.ToString())
            If status Is Nothing Then
                result = New EditorLicense(current.IsLicensed, state, current.Message, current.PurchaseUrl) With {.Busy = current.IsBusy}
            Else
                result = New EditorLicense(current.IsLicensed, state, current.Message, current.PurchaseUrl) With {
                    .Busy = current.IsBusy,
                    .MaskedKey = status.MaskedKey,
                    .Tier = status.Tier,
                    .SeatsUsed = status.SeatsUsed,
                    .SeatsTotal = status.SeatsTotal,
                    .OfflineUntil = status.ExpiresAt}
            End If
            Return result
        End Function

        ''' <summary>
        ''' Returns the license task unchanged; its string result is whatever AppLicense produces.
        ''' </summary>
        Public Function ActivateLicenseAsync(key As String) As Task(Of String) Implements IEditorSession.ActivateLicenseAsync
            Return AppLicense.Current.ActivateAsync(key)
        End Function

        Public Function CheckLicenseAsync() As Task(Of String) Implements IEditorSession.CheckLicenseAsync
            Return AppLicense.Current.ValidateAsync()
        End Function

        Public Function DeactivateLicenseAsync() As Task(Of String) Implements IEditorSession.DeactivateLicenseAsync
            Return AppLicense.Current.DeactivateAsync()
        End Function

        Public Sub OpenPurchasePage() Implements IEditorSession.OpenPurchasePage
            ' UseShellExecute lets the operating system open the URL with its default handler
            ' instead of trying to run it as an executable.
            Process.Start(New ProcessStartInfo(AppLicense.Current.PurchaseUrl) With {.UseShellExecute = True})
        End Sub

        Public Sub New(vm As MainViewModelMinimal)
            ' Every session member reads _viewModel, so a null view model is rejected at
            ' construction.
            If vm Is Nothing Then Throw New ArgumentNullException(NameOf(vm))
            _viewModel = vm
        End Sub

    End Class

End Namespace
