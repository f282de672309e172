' Turns editor requests into scene changes: gizmo drags, selection, menu commands, mesh export,
' and slicer settings. SetWorldMatrix converts a requested world matrix into a local one. It then
' places the node through KeepChildren, which wraps the change so other nodes keep or follow their
' world placement. KeepChildren re-places skinned meshes found by SkinsCarriedBy. Its inner step,
' KeepChildrenAlone, counter-moves direct children when Parent-only is on. Command queues file,
' export and exit actions on the WPF dispatcher and runs the rest at once. ExportMesh snapshots
' its options and runs exports one at a time, guarded by the shared _exporting flag.
Imports System
Imports System.Collections.Generic
Imports System.Numerics
Imports BradeZo.BradeZo.Core.Export.MeshGeneration
Imports BradeZo.BradeZo.Core.Export.Slicing
Imports BradeZo.BradeZo.Core.Scene.SceneGraph
Imports BradeZo.BradeZo.Licensing
Imports BradeZo.BradeZo.Utils.Math
Imports BradeZo.UiInterop
Imports System.ComponentModel
Imports System.Windows
Imports BradeZo.BradeZo.ViewModels

Namespace Views.Editor
Partial Public NotInheritable Class ImGuiEditorSession
    Implements IEditorSession, IDisposable

#Region "Manipulating"
    ''' <summary>During a gizmo drag: pose the node so its world transform becomes
    ''' <paramref name="value"/> (an absolute matrix from the start of the drag),
    ''' keeping its children unless Parent-only is on. Returns false -- without
    ''' touching anything -- when the transform can't be edited (non-finite or
    ''' singular parent), so the caller doesn't run the drag up.</summary>
    Public Function SetWorldMatrix(value As Numerics.Matrix4x4) As Boolean Implements IEditorSession.SetWorldMatrix
        Dim node = CurrentNode()
        ' While the current pose is moving, the parent's world comes from PosedParentWorld rather
        ' than the scene's stored parent matrix, so the solved local matches the parent the view
        ' draws.
        Dim parentWorld = If(CurrentPose().Moving, PosedParentWorld(node), _scene.GetParentWorldMatrix(node))
        Dim inverseParentWorld As Numerics.Matrix4x4 = Nothing
        ' Matrix4x4.Invert returns false for a singular parent. The inverse is also checked,
        ' because a nearly singular parent can invert to huge or non-finite entries.
        If Not SceneCompiler.MatrixFinite(value) OrElse Not Numerics.Matrix4x4.Invert(parentWorld, inverseParentWorld) OrElse Not SceneCompiler.MatrixFinite(inverseParentWorld) Then
            _viewModel.StatusText = "Cannot manipulate a nonfinite or singular transform"
            Return False
        End If
        ' The node as the view shows it: the pose's copy when it has one, otherwise the node itself.
        Dim shown = CurrentPose().Find(node.NodeId)
        ' If the requested world already matches the shown world within Close's tolerance, nothing
        ' is placed and the drag still counts as handled.
        If Close(value, ShownLocal(If(shown, node)) * parentWorld) Then Return True
        ' PlaceShown fills rejection with its reason when it refuses the matrix; the status bar
        ' shows it only on failure.
        Dim rejection = CType(Nothing, String)
        Dim placed As Boolean
        ' value * inverseParentWorld removes the parent. With row vectors, world = local * parentWorld, so
        ' local = world * inverse(parentWorld). The scene's own node takes it, keyed as placed.
        KeepChildren(node, Sub() placed = PlaceShown(node, shown, value * inverseParentWorld, rejection))
        If Not placed Then _viewModel.StatusText = rejection
        Return placed
    End Function

    ''' <summary>A matrix equal to the last within relative float error (spans vary
    ''' orders of magnitude), so it doesn't run an edit up for the soup of rounding.</summary>
    Private Shared Function Close(a As Numerics.Matrix4x4, b As Numerics.Matrix4x4) As Boolean
        Dim delta = a - b
        ' Starting at 1 keeps the tolerance from dropping below 0.000005 for matrices whose
        ' entries are all small.
        Dim scale As Single = 1
        ' Only the linear block and the translation row set the scale; the fourth column is left
        ' out.
        For Each v As Single In {a.M11, a.M12, a.M13, a.M21, a.M22, a.M23, a.M31, a.M32, a.M33, a.M41, a.M42, a.M43}
            scale = MathF.Max(scale, MathF.Abs(v))
        Next
        ' For example, a translation of 20000 gives a scale of 20000 and a tolerance of 0.1; an
        ' identity matrix gives 0.000005.
        Dim e = 0.000005F * scale
        ' All sixteen differences are checked, fourth column included, against that one tolerance.
        For Each v As Single In {delta.M11, delta.M12, delta.M13, delta.M14, delta.M21, delta.M22, delta.M23, delta.M24, delta.M31, delta.M32, delta.M33, delta.M34, delta.M41, delta.M42, delta.M43, delta.M44}
            If MathF.Abs(v) > e Then Return False
        Next
        Return True
    End Function

#End Region

#Region "Scene Tree"
    ''' <summary>
    ''' When true, non-bone nodes carry no skins and their direct children are counter-moved so they
    ''' stay in place in the world.
    ''' </summary>
    Public Property ParentOnly As Boolean Implements IEditorSession.ParentOnly

    ''' <summary>
    ''' Runs change through KeepChildrenAlone, then moves each carried skin rigidly with node.
    ''' Example with identity parents: node moves from x=0 to x=1, so cumulative is a translation of
    ''' 1, and a skin at x=5 ends at x=6.
    ''' </summary>
    Private Sub KeepChildren(node As SceneNode, change As Action)
        Dim carried = SkinsCarriedBy(node)
        ' With nothing carried, only the Parent-only handling applies.
        If carried.Count = 0 Then
            KeepChildrenAlone(node, change)
            Return
        End If
        ' World matrices here come from the stored Transform, not from ShownLocal, so a dolly's
        ' animated position plays no part.
        Dim linked = Function(item As SceneNode) item.Transform.ToMatrix() * _viewModel.Scene.GetParentWorldMatrix(item)
        Dim before = linked.Invoke(node)
        KeepChildrenAlone(node, change)
        Dim after = linked.Invoke(node)
        Dim cumulative As Numerics.Matrix4x4 = Nothing
        ' cumulative becomes inverse(before) * after, the change of node's world. If the worlds
        ' are equal or before is singular, skins stay untouched.
        If Not before = after AndAlso Numerics.Matrix4x4.Invert(before, cumulative) Then
            cumulative *= after
            For Each item In carried
                Dim parentWorld = _viewModel.Scene.GetParentWorldMatrix(item)
                Dim inverseParentWorld As Numerics.Matrix4x4 = Nothing
                If Numerics.Matrix4x4.Invert(parentWorld, inverseParentWorld) Then
                    Dim keeping = New TransformComponent() With {.Pivot = item.Transform.Pivot}
                    Dim rejection = CType(Nothing, String)
                    ' Item world times cumulative, brought back into the item's parent space.
                    ' Matrices TrySetMatrix rejects leave that item as it was, with no message.
                    If keeping.TrySetMatrix(item.Transform.ToMatrix() * parentWorld * cumulative * inverseParentWorld, rejection, True) Then
                        item.Transform = keeping
                        AutoKey(item)
                    End If
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Finds non-bone nodes, anywhere in the scene, whose SkinRoot names a skinned non-bone inside
    ''' node's subtree. These are the meshes that should follow node.
    ''' </summary>
    Private Function SkinsCarriedBy(node As SceneNode) As List(Of SceneNode)
        Dim result As New List(Of SceneNode)
        If node.Kind = SceneNode.SceneNodeKind.Bone Then
            Dim parent = _viewModel.Scene.GetParent(node)
            ' A bone carries skins only when it is not being posed and its parent is not a bone.
            If Posing(node) OrElse (parent IsNot Nothing AndAlso parent.Kind = SceneNode.SceneNodeKind.Bone) Then Return result
        ElseIf Me.ParentOnly Then
            Return result
        End If
        Dim hoisted As New HashSet(Of SceneNode)
        Dim deformers As New HashSet(Of Guid)
        Dim collect = CType(Nothing, Action(Of SceneNode))
        ' Post-order walk of node's subtree, node included, collecting the ids of non-bone nodes
        ' that have a SkinRoot.
        collect = Sub(swept)
                      For Each child In swept.Children
                          collect(child)
                      Next
                      If swept.Kind <> SceneNode.SceneNodeKind.Bone AndAlso swept.SkinRoot <> Guid.Empty Then deformers.Add(swept.NodeId)
                  End Sub
        collect(node)
        If deformers.Count = 0 Then Return result
        ' Ancestors of node are gathered so none of them is moved by a change made to its own
        ' descendant.
        Dim walked As New HashSet(Of SceneNode)
        Dim ancestor = _viewModel.Scene.GetParent(node)
        While Not (ancestor Is Nothing)
            walked.Add(ancestor)
            ancestor = _viewModel.Scene.GetParent(ancestor)
        End While
        Dim sweep = CType(Nothing, Action(Of SceneNode))
        sweep = Sub(swept)
                    ' The sweep always descends through non-bone nodes. It enters a bone only when
                    ' the bone's id is in deformers or the bone is in hoisted.
                    If swept.Kind <> SceneNode.SceneNodeKind.Bone AndAlso deformers.Contains(swept.SkinRoot) AndAlso Not walked.Contains(swept) Then result.Add(swept)
                    If swept.Kind <> SceneNode.SceneNodeKind.Bone AndAlso hoisted.Contains(swept) Then
                        For Each child In swept.Children
                            If child.Kind = SceneNode.SceneNodeKind.Bone Then hoisted.Add(child)
                        Next
                    End If
                    If swept.Kind <> SceneNode.SceneNodeKind.Bone OrElse deformers.Contains(swept.NodeId) OrElse hoisted.Contains(swept) Then
                        For Each child In swept.Children
                            sweep(child)
                        Next
                    End If
                End Sub
        ' The sweep covers the whole scene from every root, not just node's subtree.
        For Each root In _viewModel.Scene.RootNodes
            sweep(root)
        Next
        Return result
    End Function

    ''' <summary>
    ''' Runs change and, under Parent-only, counter-transforms node's direct children so their world
    ''' placement is unchanged.
    ''' </summary>
    Private Sub KeepChildrenAlone(node As SceneNode, change As Action)
        ' Bones, childless nodes and Parent-only being off just run the change.
        If Not Me.ParentOnly OrElse node.Children.Count = 0 OrElse node.Kind = SceneNode.SceneNodeKind.Bone Then
            change.Invoke()
            Return
        End If
        Dim before = ShownLocal(node)
        change.Invoke()
        Dim after = ShownLocal(node)
        If before = after Then Return
        Dim inverseAfter As Numerics.Matrix4x4 = Nothing
        If Not Numerics.Matrix4x4.Invert(after, inverseAfter) Then Return
        ' Each child's new local is childLocal * before * inverse(after), so multiplying by after
        ' gives back childLocal * before. Example: parent moves from x=0 to x=2, cumulative shifts
        ' by -2, and a child at local x=3 goes to 1, still at world x=3.
        Dim cumulative = before * inverseAfter
        Dim remaining = 0
        For Each child In node.Children
            Dim keeping = New TransformComponent() With {.Pivot = child.Transform.Pivot}
            ' A dolly is a camera's eye in the world: it travels with the group.
            Dim rejection = CType(Nothing, String)
            ' Dolly children and children whose matrix TrySetMatrix rejects are counted and keep
            ' their old local, so they move with the parent. The last argument is false for bone
            ' children.
            If child.Dolly IsNot Nothing OrElse Not keeping.TrySetMatrix(child.Transform.ToMatrix() * cumulative, rejection, child.Kind <> SceneNode.SceneNodeKind.Bone) Then
                remaining += 1
            Else
                child.Transform = keeping
                AutoKey(child)
            End If
        Next
        ' The count, not the names, is reported, and only when at least one child moved with the
        ' parent.
        If remaining > 0 Then _viewModel.StatusText = $"{remaining} child object(s) could not be kept in place and moved with the parent."
    End Sub

#End Region

#Region "Properties Panel"
    ''' <summary>A node's local transform as it's being shown, not as it is: the
    ''' dolly plays where it stands.</summary>
    Private Function ShownLocal(node As SceneNode) As Numerics.Matrix4x4
        ' Only Position is replaced, by the dolly's position at AnimationTime; rotation, scale,
        ' pivot and shear come from the stored transform.
        If Not (node.Dolly Is Nothing) Then
            Dim frozen = node.Transform
            Return New TransformComponent() With {
                .Position = node.Dolly.PositionAt(AnimationTime),
                .RotationEulerDegrees = frozen.RotationEulerDegrees,
                .Scale = frozen.Scale,
                .Pivot = frozen.Pivot,
                .Shear = frozen.Shear}.ToMatrix()
        End If
        Return node.Transform.ToMatrix()
    End Function

#End Region

    Public Sub [Select](id As Guid) Implements IEditorSession.[Select]
        ' Any edit the session owns is finished before the selection changes.
        FinishOwnedEditAndRequireIdle()
        ' An id that matches no node sets the selection to Nothing.
        _viewModel.Scene.SelectedNode = Find(_viewModel.Scene.RootNodes, id)
    End Sub

    ''' <summary>
    ''' Depth-first, parent before children, returning the first node with that id or Nothing.
    ''' </summary>
    Private Shared Function Find(nodes As IEnumerable(Of SceneNode), id As Guid) As SceneNode
        For Each node In nodes
            If node.NodeId = id Then Return node
            Dim child = Find(node.Children, id)
            If child IsNot Nothing Then Return child
        Next
        Return Nothing
    End Function

#Region "Menu Items"
    Public Sub Command(name As String) Implements IEditorSession.Command
        Dim app = System.Windows.Application.Current
        ' File, export and exit actions are posted with BeginInvoke, so they run after the current
        ' call returns. Everything else, and every action when there is no WPF Application, runs
        ' inline.
        If Not (app Is Nothing) AndAlso (name = "new" OrElse name = "open" OrElse name = "recover" _
            OrElse name = "save" OrElse name = "save_as" OrElse name = "export_obj" OrElse name = "export_stl" _
            OrElse name = "exit") Then
            app.Dispatcher.BeginInvoke(CType(Sub() ExecuteCommandNow(name), Action))
        Else
            ExecuteCommandNow(name)
        End If
    End Sub

    Private Sub ExecuteCommandNow(name As String)
        ' Runs before every action, so no command starts in the middle of an owned edit.
        FinishOwnedEditAndRequireIdle()
        Select Case name
            Case "new" : _viewModel.NewSceneCommand.Execute(Nothing)
            Case "open" : _viewModel.OpenFileCommand.Execute(Nothing)
            Case "recover" : _viewModel.RecoverAutosaveCommand.Execute(Nothing)
            Case "save_as" : _viewModel.SaveAsFileCommand.Execute(Nothing)
            Case "export_obj" : _viewModel.ExportMesh(".obj", Nothing)
            Case "export_stl" : _viewModel.ExportMesh(".stl", Nothing)
            Case "exit" : _viewModel.ExitCommand.Execute(Nothing)
            Case "sphere" : _viewModel.CreateSphereCommand.Execute(Nothing)
            Case "box" : _viewModel.CreateBoxCommand.Execute(Nothing)
            Case "cylinder" : _viewModel.CreateCylinderCommand.Execute(Nothing)
            Case "torus" : _viewModel.CreateTorusCommand.Execute(Nothing)
            Case "capsule" : _viewModel.CreateCapsuleCommand.Execute(Nothing)
            Case "cone" : _viewModel.CreateConeCommand.Execute(Nothing)
            Case "bone"
                ' Bone scales are settled before a bone is created.
                SettleBoneScales()
                Dim selected = _viewModel.Scene.SelectedNode
                ' A selected non-root primitive gets a bone beside it. Otherwise the bone goes
                ' under the selection if its kind is supported, or under the default parent.
                If selected IsNot Nothing AndAlso selected.Kind = SceneNode.SceneNodeKind.Primitive AndAlso Not _viewModel.Scene.IsRoot(selected) Then
                    CreateBoneBeside(selected)
                Else
                    CreateBone(If(selected IsNot Nothing AndAlso SupportedKind(selected), selected, _viewModel.Scene.GetDefaultParent()))
                End If
            Case "camera", "light_point", "light_spot", "light_sun"
                ' The action name is passed on unchanged to choose the object to create.
                CreateSceneObject(_viewModel.Scene.GetDefaultParent(), name)
            Case "skeleton_body" : CreateBody()
            Case "import_model"
                PickPath(Function() _viewModel.PickModelPath(), AddressOf ImportModel)
            Case "import_animation"
                AnimationTarget()
                PickPath(Function() _viewModel.PickAnimationPath(), AddressOf ImportAnimation)
            Case "skeleton_human", "skeleton_quadruped", "skeleton_bird", "skeleton_fish",
                 "skeleton_snake", "skeleton_spider", "skeleton_insect", "skeleton_tentacle"
                ' The skeleton enum comes from the index in SkeletonTemplates.Names of the name
                ' after "skeleton_", matched ignoring case, so the enum order must match that list.
                CreateSkeleton(CType(Array.FindIndex(SkeletonTemplates.Names, Function(templateName) String.Equals("skeleton_" & templateName, name, StringComparison.OrdinalIgnoreCase)), SkeletonTemplate))
            Case "empty_group" : _viewModel.Scene.CreateEmptyGroup(_viewModel.Scene.GetDefaultParent())
                _viewModel.StatusText = "Created an empty group at the scene root."
            Case "group"
                ' Commands whose CanExecute is false throw InvalidOperationException, and the
                ' message tells the user what to select.
                If Not _viewModel.GroupCommand.CanExecute(Nothing) Then
                    Throw New InvalidOperationException("Select a container with children to group.")
                End If
                _viewModel.GroupCommand.Execute(Nothing)
            Case "duplicate"
                If _viewModel.Scene.SelectedNode Is Nothing OrElse _viewModel.Scene.IsRoot(_viewModel.Scene.SelectedNode) Then
                    Throw New InvalidOperationException("Select an object to duplicate.")
                End If
                _viewModel.Scene.DuplicateSelectedAsSibling()
            Case "delete"
                If Not _viewModel.DeleteSelectedCommand.CanExecute(Nothing) Then
                    Throw New InvalidOperationException("Select an object to delete.")
                End If
                _viewModel.DeleteSelectedCommand.Execute(Nothing)
            Case "copy"
                If Not _viewModel.CopyCommand.CanExecute(Nothing) Then
                    Throw New InvalidOperationException("Select an object to copy.")
                End If
                _viewModel.CopyCommand.Execute(Nothing)
            Case "paste"
                If Not _viewModel.PasteCommand.CanExecute(Nothing) Then
                    Throw New InvalidOperationException("Copy an object before pasting.")
                End If
                _viewModel.PasteCommand.Execute(Nothing)
            Case "save" : _viewModel.SaveFileCommand.Execute(Nothing)
            Case "undo" : _viewModel.UndoCommand.Execute(Nothing)
            Case "redo" : _viewModel.RedoCommand.Execute(Nothing)
            Case Else
                ' Any other name is parsed as a PrimitiveType, ignoring case; a name that doesn't
                ' parse throws ArgumentException.
                Dim [type] As SceneNode.PrimitiveType
                If Not [Enum].TryParse(Of SceneNode.PrimitiveType)(name, True, [type]) Then
                    Throw New ArgumentException("Unknown editor action.", NameOf(name))
                End If
                _viewModel.Scene.AddExtendedPrimitive([type], Nothing)
        End Select
    End Sub


    Public Sub ExportMesh(options As EditorMeshExport) Implements IEditorSession.ExportMesh
        If options Is Nothing Then Throw New ArgumentNullException(NameOf(options))
        ' The license check runs before anything is queued, so an unlicensed call throws at once.
        AppLicense.Current.Require("Exporting meshes")
        ' Settings are copied from options now, yet the export still reads options' extension when
        ' it runs. The Method cast doesn't check that the value is a defined MeshMethod.
        Dim settings = New MeshExportSettings() With {
            .Resolution = options.Resolution,
            .FeatureDetail = options.FeatureDetail,
            .AngleToleranceDegrees = options.AngleToleranceDegrees,
            .SeamRelaxation = options.SeamRelaxation,
            .RemeshThin = options.RemeshThin,
            .Method = CType(options.Method, MeshMethod),
            .MaxEdge = options.MaxEdge,
            .Chunks = options.Chunks,
            .SeedsPerChunk = options.SeedsPerChunk,
            .Threads = options.Threads,
            .MaxHoleEdges = options.MaxHoleEdges,
            .SeedCell = options.SeedCell}
        ' The closure captures options and the settings built here.
        Dim write = Sub() _viewModel.ExportMesh(options.Extension, settings)
        Dim app = System.Windows.Application.Current
        ' Without a WPF Application the export runs inline and skips the _exporting guard.
        If app Is Nothing Then
            write.Invoke()
        Else
            app.Dispatcher.BeginInvoke(CType(Sub() WriteExportExclusive(write), Action))
        End If
    End Sub

    ''' <summary>
    ''' Set only while a queued export's write is running on the dispatcher.
    ''' </summary>
    Private _exporting As Boolean

    ''' <summary>
    ''' Runs one export at a time on the dispatcher. The save dialog pumps the dispatcher, so an
    ''' export queued while another is open would otherwise start inside it; it is turned away.
    ''' </summary>
    Private Sub WriteExportExclusive(write As Action)
        ' A second export is dropped with a status message, not queued for later.
        If _exporting Then
            _viewModel.StatusText = "An export is already running: finish it first."
            Return
        End If
        _exporting = True
        Try
            write()
        Finally
            ' Cleared in Finally, so an export that throws doesn't block later ones.
            _exporting = False
        End Try
    End Sub

    ''' <summary>
    ''' Copies each editor slice option field by field without range checks. Enums are converted by
    ''' cast, and null start or end G-code becomes an empty string.
    ''' </summary>
    Private Shared Function ToSliceSettings(options As EditorSliceSettings) As SliceSettings
        If options Is Nothing Then Throw New ArgumentNullException(NameOf(options))
        Return New SliceSettings() With {
            .Scale = options.Scale,
            .LayerHeight = options.LayerHeight,
            .LineWidth = options.LineWidth,
            .Perimeters = options.Perimeters,
            .InfillDensity = options.InfillDensity,
            .TopLayers = options.TopLayers,
            .BottomLayers = options.BottomLayers,
            .FirstLayerHeight = options.FirstLayerHeight,
            .InfillAngle = options.InfillAngle,
            .OuterWallFirst = options.OuterWallFirst,
            .InfillPattern = CType(options.InfillPattern, InfillPattern),
            .Seam = CType(options.Seam, SeamPlacement),
            .SkirtLoops = options.SkirtLoops,
            .SkirtDistance = options.SkirtDistance,
            .BrimWidth = options.BrimWidth,
            .FilamentDiameter = options.FilamentDiameter,
            .Flow = options.Flow,
            .FanSpeed = options.FanSpeed,
            .NozzleTemperature = options.NozzleTemperature,
            .BedTemperature = options.BedTemperature,
            .PrintSpeed = options.PrintSpeed,
            .OuterWallSpeed = options.OuterWallSpeed,
            .FirstLayerSpeed = options.FirstLayerSpeed,
            .TravelSpeed = options.TravelSpeed,
            .Retraction = options.Retraction,
            .ZHop = options.ZHop,
            .AdaptiveLayers = options.AdaptiveLayers,
            .MinLayerHeight = options.MinLayerHeight,
            .AdaptiveStep = options.AdaptiveStep,
            .Supports = options.Supports,
            .SupportAngle = options.SupportAngle,
            .SupportSpacing = options.SupportSpacing,
            .BridgeSpeed = options.BridgeSpeed,
            .BridgeFlow = options.BridgeFlow,
            .StartGcode = If(options.StartGcode, ""),
            .EndGcode = If(options.EndGcode, ""),
            .BedWidth = options.BedWidth,
            .BedDepth = options.BedDepth,
            .OffsetX = options.OffsetX,
            .OffsetY = options.OffsetY}
    End Function

#End Region

End Class
End Namespace
