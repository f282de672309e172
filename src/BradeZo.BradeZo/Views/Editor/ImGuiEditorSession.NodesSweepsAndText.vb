' Handles the editor commands that change scene nodes, materials, swept shapes, extruded text and
' custom profiles, each acting on the scene view model behind `_viewModel`. Most commands that
' change the tree or store new shape data first call FinishOwnedEditAndRequireIdle, which commits
' this session's own pending edit, refuses to run while any other edit is still open, and
' validates the whole tree before anything changes. Sweep path edits all go through
' UpdateSweepPath, which copies the stored sweep into lists, applies the change, realigns
' per-point sections, scales and twists, then repacks. Section, inner-wall, texture and build
' commands wrap their single change in ApplyEdit. Tree moves end in ReparentNode or a scene view
' model method.
Imports System.Numerics
Imports System.Windows
Imports System.Windows.Media
Imports BradeZo.BradeZo.Core.Scene
Imports BradeZo.BradeZo.Core.Scene.SceneGraph
Imports BradeZo.BradeZo.ViewModels
Imports BradeZo.UiInterop

Namespace Views.Editor

Partial Public NotInheritable Class ImGuiEditorSession
    Implements IEditorSession

    Public Sub BrowseMaterialTexture(slot As Integer) Implements IEditorSession.BrowseMaterialTexture
        ' The slot is range-checked before the conversion to TextureSlot further down, so an
        ' out-of-range number never reaches the material.
        If slot < 0 OrElse slot >= SurfaceMaterial.SlotCount Then Throw New ArgumentOutOfRangeException(NameOf(slot))
        FinishOwnedEditAndRequireIdle()
        ' The node is captured now, so the deferred picker below writes to the node that was
        ' selected when the command was issued.
        Dim node = _viewModel.Scene.SelectedNode
        If node Is Nothing OrElse node.Kind <> SceneNode.SceneNodeKind.Primitive Then Throw New InvalidOperationException("Select a primitive to give its material a texture.")
        ' The chosen image goes on the slot of this node's material; a cancelled pick changes nothing.
        Dim browse As Action = Sub()
                                   Dim path = _viewModel.PickTexturePath()
                                   If Not String.IsNullOrWhiteSpace(path) Then _viewModel.Scene.ApplyEdit(Sub() node.Material = node.Material.WithMap(CType(slot, TextureSlot), path))
                               End Sub
        ' With no WPF Application the picker runs at once. Otherwise it is queued on the
        ' dispatcher so the current UI call can return before the file dialog opens.
        Dim app = Application.Current
        If app Is Nothing Then
            browse()
            Return
        End If
        app.Dispatcher.BeginInvoke(New Action(Sub()
                                                  ' If the selection moved to another node while the
                                                  ' picker was queued, the pick is dropped.
                                                  If ReferenceEquals(_viewModel.Scene.SelectedNode, node) Then browse()
                                              End Sub), New Object() {})
    End Sub

    Public Sub SetExtruder(value As Integer) Implements IEditorSession.SetExtruder
        ' The check only keeps the value inside 0 to MaxExtruder; the choice is stored directly on
        ' the node.
        If value < 0 OrElse value > SceneNode.MaxExtruder Then Throw New ArgumentOutOfRangeException(NameOf(value), "The extruder must be between 0 and 7.")
        Dim node = CurrentNode()
        If node.Kind <> SceneNode.SceneNodeKind.Primitive Then Throw New InvalidOperationException("An extruder is chosen for a primitive.")
        node.Extruder = value
    End Sub

    Public Sub ConvertCsgToGroup() Implements IEditorSession.ConvertCsgToGroup
        ' Only the Kind changes. CsgOperation and CsgBlendRadius keep whatever values they had.
        CsgNode().Kind = SceneNode.SceneNodeKind.Group
    End Sub

    Public Sub ConvertGroupToCsg() Implements IEditorSession.ConvertGroupToCsg
        Dim node = CurrentNode()
        ' A boolean needs at least two operands, so groups with fewer children are refused.
        If node.Kind <> SceneNode.SceneNodeKind.Group OrElse node.Children.Count < 2 Then Throw New InvalidOperationException("Select a group with at least two operands.")
        node.Kind = SceneNode.SceneNodeKind.Csg
        ' The converted node always starts as a plain union with no blending, whatever the fields
        ' held before.
        node.CsgOperation = SceneNode.BooleanMode.Union
        node.CsgBlendRadius = 0!
    End Sub

    Public Sub Rename(name As String) Implements IEditorSession.Rename
        ' Null becomes empty, and the length is counted after trimming, so "  Box  " is stored as
        ' "Box" with a length of 3.
        Dim value = (If(name, "")).Trim()
        ' Char.IsControl also catches line breaks and tabs, which keeps every name on one line.
        If value.Length = 0 OrElse value.Length > 128 OrElse value.Any(Function(character) Char.IsControl(character)) Then Throw New ArgumentException("Use a name of 1 to 128 characters on one line.", NameOf(name))
        CurrentNode().Name = value
    End Sub

    Private Sub FinishOwnedEditAndRequireIdle()
        ' The order matters: the session's own edit is committed first, so an IsEditing still true
        ' afterwards means another owner holds the scene.
        EnsureOpen()
        CommitEdit()
        If _viewModel.Scene.IsEditing Then Throw New InvalidOperationException("Finish the active edit before using scene commands in the UI preview.")
        ' Tree validation runs before the command, so a command never starts from a tree that
        ' fails SceneCompiler's checks.
        SceneCompiler.ValidateTree(_viewModel.Scene.RootNodes)
    End Sub

    Public Sub SetNodeVisibility(id As Guid, visible As Boolean) Implements IEditorSession.SetNodeVisibility
        FinishOwnedEditAndRequireIdle()
        Dim vm = _viewModel.Scene
        Dim node = Find(vm.RootNodes, id)
        ' A root node is refused here as well as a node that is not found.
        If node Is Nothing OrElse vm.IsRoot(node) Then Throw New InvalidOperationException("Select an attached object to change visibility.")
        ' An unchanged value returns early, so no empty gesture is recorded.
        If node.IsVisible = visible Then Return
        Dim gesture As New EditGestureSession()
        ' Begin returns False when another gesture is active, and that is reported instead of
        ' being changed silently.
        If Not gesture.Begin(vm) Then Throw New InvalidOperationException("Finish the active edit before changing visibility.")
        Try
            node.IsVisible = visible
            gesture.Commit()
        Catch
            ' If setting the flag throws, the gesture is cancelled before the exception is
            ' rethrown, so no half-open gesture is left on the scene.
            gesture.Cancel()
            Throw
        End Try
    End Sub

    Public Sub NodeCommand(id As Guid, command As String) Implements IEditorSession.NodeCommand
        FinishOwnedEditAndRequireIdle()
        Dim node = Find(_viewModel.Scene.RootNodes, id)
        If node Is Nothing Then Throw New InvalidOperationException("The object is no longer in this document.")
        ' Every action name is checked against this fixed list before any state changes.
        If command <> "duplicate" AndAlso command <> "delete" AndAlso command <> "copy" AndAlso command <> "paste" AndAlso command <> "move_up" AndAlso command <> "move_down" AndAlso command <> "move_out" AndAlso command <> "move_root" AndAlso command <> "wrap_group" AndAlso command <> "ungroup" Then Throw New ArgumentException("Unknown object action.", NameOf(command))
        ' Paste is the only action that may target a root, since it only adds into the node.
        If command <> "paste" AndAlso _viewModel.Scene.IsRoot(node) Then Throw New InvalidOperationException("The scene root cannot be changed by this command.")
        If command = "paste" AndAlso (Not SupportedKind(node) OrElse Not _viewModel.Scene.CanPaste) Then Throw New InvalidOperationException("Copy an object before pasting into a supported container.")
        If command = "move_up" OrElse command = "move_down" Then
            Dim parent = _viewModel.Scene.GetParent(node)
            If parent Is Nothing Then Throw New InvalidOperationException("The object is no longer in this document.")
            Dim index = parent.Children.IndexOf(node)
            If index < 0 Then Throw New InvalidOperationException("The object is no longer in this document.")
            ' Moving the first child up or the last child down is a silent no-op.
            If (command = "move_up" AndAlso index = 0) OrElse (command = "move_down" AndAlso index = parent.Children.Count - 1) Then Return
            ' Moving down passes index + 2. For B at index 1 in A, B, C the target is 3, counted
            ' in the list that still holds B, which lands B after C.
            Dim destinationIndex = If(command = "move_up", index - 1, index + 2)
            If Not _viewModel.Scene.MoveNode(node, parent, destinationIndex, False) Then Throw New InvalidOperationException("The object could not be reordered.")
            _viewModel.StatusText = $"Moved '{node.Name}' {If(command = "move_up", "up", "down")} in its parent."
        ElseIf command = "move_root" Then
            ' The default parent is passed to ReparentNode, which also runs its cycle and
            ' same-parent checks.
            ReparentNode(id, _viewModel.Scene.GetDefaultParent().NodeId, preserveWorld:=True)
        ElseIf command = "move_out" Then
            Dim container = _viewModel.Scene.GetParent(node)
            Dim grandparent = If(container Is Nothing, Nothing, _viewModel.Scene.GetParent(container))
            ' A node whose parent has no parent of its own is left where it is, without a message.
            If grandparent IsNot Nothing Then ReparentNode(id, grandparent.NodeId, preserveWorld:=True)
        ElseIf command = "wrap_group" Then
            Dim group = _viewModel.Scene.WrapNodeInGroup(node)
            _viewModel.StatusText = $"Grouped '{node.Name}' as '{group.Name}'."
        ElseIf command = "ungroup" Then
            If node.Kind <> SceneNode.SceneNodeKind.Group Then Throw New InvalidOperationException("Select a group to remove its container.")
            ' UngroupSelected works on the selection, so the group is selected first.
            _viewModel.Scene.SelectedNode = node
            Try
                If Not _viewModel.Scene.UngroupSelected() Then Throw New InvalidOperationException("This group could not be removed.")
            Catch ex As NotSupportedException
                ' The original exception is kept as the inner exception, and the message gains a
                ' hint about moving children one at a time.
                Throw New NotSupportedException(ex.Message & " Move children out individually; press Shift after starting a drag if you need to keep their local transforms.", ex)
            End Try
            _viewModel.StatusText = $"Removed group '{node.Name}'; its children remain in the scene."
        Else
            ' The remaining actions (duplicate, delete, copy and paste) run through Command on the
            ' selection, so the node is selected first.
            _viewModel.Scene.SelectedNode = node
            Me.Command(command)
        End If
    End Sub

    Private Shared Function ReadSweep(node As SceneNode) As EditorSweep
        ' Returns Nothing for any node that is not a SweptCustom primitive. Callers use that to
        ' reject the command.
        If node Is Nothing OrElse node.Primitive <> SceneNode.PrimitiveType.SweptCustom Then Return Nothing
        Dim parameters = node.PrimitiveParameters
        ' The packed parameter array is decoded through SweepProfile's accessors. Positions 2 and
        ' 3 go straight into the constructor's third and fourth arguments.
        Return New EditorSweep(SweepProfile.GetProfile(parameters), SweepProfile.GetPath(parameters), parameters(2), parameters(3)) With {
            .PointScales = SweepProfile.GetPointScales(parameters),
            .Sections = SweepProfile.GetSections(parameters),
            .Inner = SweepProfile.GetInner(parameters),
            .Twists = SweepProfile.GetTwists(parameters)}
    End Function

    Public Function SampleSweepPath(path As Vector3(), strength As Single) As Vector3() Implements IEditorSession.SampleSweepPath
        EnsureOpen()
        ' Sampling only reads the given points and never touches the scene.
        Return SweepProfile.SamplePath(path, strength, Nothing)
    End Function
    Private Sub UpdateSweepPath(change As Action(Of List(Of Vector3), List(Of Single)), Optional strength As Single? = Nothing, Optional twistChange As Action(Of List(Of Single)) = Nothing)
        ' The stored arrays are copied into lists, so the change delegates can insert and remove
        ' freely and the stored sweep stays untouched until the repack succeeds.
        Dim node = CurrentNode()
        Dim sweep = ReadSweep(node)
        If sweep Is Nothing Then Throw New InvalidOperationException("Select a sweep to edit its path.")
        Dim path = sweep.Path.ToList()
        Dim scales = sweep.PointScales.ToList()
        Dim twists = sweep.Twists.ToList()
        change(path, scales)
        If twistChange IsNot Nothing Then twistChange(twists)
        ' Only add or remove the section at the point where the path changed,
        ' so that dragging, undo, and redo keep the sweep consistent.
        Dim sections = sweep.Sections.ToList()
        Dim profile = sweep.Profile
        ' Realignment happens only when a change added or removed a point. Moves, scale edits and
        ' twist edits keep the counts equal.
        If path.Count <> sections.Count Then
            Dim insertion = 0
            ' The insertion index is the first position where the new path differs from the old
            ' one. For old P0, P1, P2 with Q inserted at 1 it stops at 1. When the last point is
            ' removed it runs to the shorter length, 2 for a path of three.
            While insertion < Math.Min(path.Count, sections.Count) AndAlso path(insertion) = sweep.Path(insertion)
                insertion += 1
            End While
            If path.Count > sections.Count Then
                ' A new point gets an empty section, meaning it has no cross-section of its own.
                sections.Insert(insertion, Array.Empty(Of Single))
            Else
                sections.RemoveAt(insertion)
            End If
            ' Twists and scales are grown or shrunk at the same index as the sections, so all
            ' per-point lists keep the path's length.
            For Each values In {twists, scales}
                If path.Count > values.Count Then
                    ' A new first point copies the old first twist and scale, and a new last point
                    ' copies the old last ones. Any other new point takes the mean of its
                    ' neighbours, so 10 and 30 give 20.
                    values.Insert(insertion, If(insertion = 0, values(0), If(insertion = values.Count, values(insertion - 1), (values(insertion - 1) + values(insertion)) * 0.5F)))
                Else
                    values.RemoveAt(insertion)
                End If
            Next
            ' If removing the first point moved a real section into slot 0, that section becomes
            ' the main profile and slot 0 is cleared. The first point's shape is always carried by
            ' the profile.
            If sections(0).Length > 0 Then
                profile = sections(0)
                sections(0) = Array.Empty(Of Single)
            End If
        End If
        ' The strength argument is set only by SetSweepStrength. Every other edit keeps the stored
        ' strength.
        Dim parameters = SweepProfile.Pack(profile, path.ToArray(), If(strength, sweep.Strength), sweep.Scale, scales.ToArray(), sections.ToArray(), sweep.Inner, twists.ToArray())
        Dim problem = SweepProfile.ValidationError(parameters, Nothing)
        If problem IsNot Nothing Then
            ' An invalid path edit is reported in the status bar and dropped, not thrown, so a
            ' drag that passes through a bad shape leaves the node unchanged.
            _viewModel.StatusText = "Path: " & problem
        Else
            node.PrimitiveParameters = parameters
        End If
    End Sub

    Public Sub SetSweepPoint(index As Integer, value As Vector3) Implements IEditorSession.SetSweepPoint
        ' Validate checks the point before the path is touched. An out-of-range index fails inside
        ' the list operation.
        Validate(value)
        UpdateSweepPath(Sub(path, scales) path(index) = value)
    End Sub
    Public Sub InsertSweepPoint(index As Integer, value As Vector3) Implements IEditorSession.InsertSweepPoint
        Validate(value)
        UpdateSweepPath(Sub(path, scales) path.Insert(index, value))
    End Sub
    Public Sub RemoveSweepPoint(index As Integer) Implements IEditorSession.RemoveSweepPoint
        UpdateSweepPath(Sub(path, scales) path.RemoveAt(index))
    End Sub
    Public Sub SetSweepPointScale(index As Integer, value As Single) Implements IEditorSession.SetSweepPointScale
        ' Scale edits keep the point count, so no realignment follows.
        UpdateSweepPath(Sub(path, scales) scales(index) = value)
    End Sub
    Public Sub SetSweepPointTwist(index As Integer, degrees As Single) Implements IEditorSession.SetSweepPointTwist
        If Not Single.IsFinite(degrees) Then Throw New ArgumentOutOfRangeException(NameOf(degrees))
        UpdateSweepPath(Sub(path, scales)
                            ' The path delegate only checks the index. The twist itself is written
                            ' by twistChange, on the twist list that UpdateSweepPath copies.
                            If index < 0 OrElse index >= path.Count Then Throw New ArgumentOutOfRangeException(NameOf(index))
                        End Sub, twistChange:=Sub(values) values(index) = degrees)
    End Sub

    Public Sub SetSweepSection(index As Integer, profile As Single()) Implements IEditorSession.SetSweepSection
        FinishOwnedEditAndRequireIdle()
        Dim node = _viewModel.Scene.SelectedNode
        Dim sweep = ReadSweep(node)
        If sweep Is Nothing Then Throw New InvalidOperationException("Select a sweep to edit its sections.")
        ' A section exists for each path point, so the index is checked against the path length.
        If index < 0 OrElse index >= sweep.Path.Length Then Throw New ArgumentOutOfRangeException(NameOf(index))
        profile = If(profile, Array.Empty(Of Single))
        ' Index 0 stands for the main profile, so it cannot be emptied. An empty profile at any
        ' later index removes that point's own section.
        If index = 0 AndAlso profile.Length = 0 Then Throw New ArgumentException("The first point always has a section.")
        Dim sections = sweep.Sections
        ' Index 0 replaces the main profile through the first Pack argument; any other index
        ' writes into the sections array read from the node.
        If index > 0 Then sections(index) = profile
        Dim parameters = SweepProfile.Pack(If(index = 0, profile, sweep.Profile), sweep.Path, sweep.Strength, sweep.Scale, sweep.PointScales, sections, sweep.Inner, sweep.Twists)
        Dim problem = SweepProfile.ValidationError(parameters, Nothing)
        ' Unlike the path edits, an invalid section is rejected with an exception and nothing is
        ' stored.
        If problem IsNot Nothing Then Throw New ArgumentException(problem)
        _viewModel.Scene.ApplyEdit(Sub() node.PrimitiveParameters = parameters)
    End Sub

    Public Sub SetSweepInner(profile As Single()) Implements IEditorSession.SetSweepInner
        FinishOwnedEditAndRequireIdle()
        Dim node = _viewModel.Scene.SelectedNode
        Dim sweep = ReadSweep(node)
        If sweep Is Nothing Then Throw New InvalidOperationException("Select a sweep to make it hollow.")
        ' An empty inner profile makes the sweep solid again, as the status text below reports.
        profile = If(profile, Array.Empty(Of Single))
        Dim parameters = SweepProfile.Pack(sweep.Profile, sweep.Path, sweep.Strength, sweep.Scale, sweep.PointScales, sweep.Sections, profile, sweep.Twists)
        Dim problem = SweepProfile.ValidationError(parameters, Nothing)
        If problem IsNot Nothing Then Throw New ArgumentException(problem)
        _viewModel.Scene.ApplyEdit(Sub() node.PrimitiveParameters = parameters)
        _viewModel.StatusText = If(profile.Length = 0, $"'{node.Name}' is solid.", $"'{node.Name}' is hollow.")
    End Sub

    Private Shared Function ReadText(node As SceneNode) As EditorText
        ' Text parameters that fail validation are treated like a non-text node, so callers never
        ' decode a malformed array.
        If node Is Nothing OrElse node.Primitive <> SceneNode.PrimitiveType.ExtrudedText OrElse TextProfile.ValidationError(node.PrimitiveParameters) IsNot Nothing Then Return Nothing
        Dim parameters = node.PrimitiveParameters
        ' Depth is stored as half its value and doubled here. SetText halves it, so a depth of 4
        ' is stored as 2 and read back as 4.
        Return New EditorText(TextProfile.GetText(parameters), TextProfile.GetFont(parameters), parameters(0), parameters(1) * 2!, TextProfile.IsBold(parameters), TextProfile.IsItalic(parameters), TextProfile.GetAlignment(parameters))
    End Function

    Public Sub SetText(text As EditorText) Implements IEditorSession.SetText
        If text Is Nothing Then Throw New ArgumentNullException(NameOf(text))
        Dim node = CurrentNode()
        If node.Primitive <> SceneNode.PrimitiveType.ExtrudedText Then Throw New InvalidOperationException("Select a text object to change its text.")
        ' Windows line breaks become single LF, so "A\r\nB" is packed as "A\nB".
        Dim parameters = TextProfile.Pack(text.Text.Replace(vbCrLf, vbLf), text.Font, text.Size, text.Depth * 0.5F, text.Bold, text.Italic, text.Alignment)
        Dim problem = TextProfile.ValidationError(parameters)
        If problem IsNot Nothing Then Throw New ArgumentException(problem)
        node.PrimitiveParameters = parameters
    End Sub

    Public Function ListFonts() As String() Implements IEditorSession.ListFonts
        ' The font list is built on first use and then cached. Names are deduplicated and sorted
        ' without regard to case.
        If _fonts Is Nothing Then _fonts = Fonts.SystemFontFamilies.Select(Function(f) f.Source).Distinct().OrderBy(Function(n) n, StringComparer.OrdinalIgnoreCase).ToArray()
        Return _fonts
    End Function

    Public Sub SetSweepWall(thickness As Single) Implements IEditorSession.SetSweepWall
        ' A thickness must be finite and above zero before it is used as an inset.
        If Not Single.IsFinite(thickness) OrElse thickness <= 0F Then Throw New ArgumentOutOfRangeException(NameOf(thickness), "The wall needs a thickness.")
        Dim sweep = ReadSweep(_viewModel.Scene.SelectedNode)
        If sweep Is Nothing Then Throw New InvalidOperationException("Select a sweep to make it a tube.")
        ' The inner outline is the outer profile inset by the thickness. It then passes through
        ' SetSweepInner's validation, edit and status text.
        SetSweepInner(SweepProfile.Inset(sweep.Profile, thickness))
    End Sub
    Public Sub SetSweepStrength(value As Single) Implements IEditorSession.SetSweepStrength
        ' The path delegate does nothing, so only the strength is repacked and validated.
        UpdateSweepPath(Sub(path, scales) Return, strength:=value)
    End Sub

    Public Sub BuildSweep(sweep As EditorSweep, parentId As Guid, replaceId As Guid) Implements IEditorSession.BuildSweep
        If sweep Is Nothing Then Throw New ArgumentNullException(NameOf(sweep))
        ' Empty point scales, and twists whose count differs from the path's, are passed to Pack
        ' as Nothing.
        Dim parameters = SweepProfile.Pack(sweep.Profile, sweep.Path, sweep.Strength, sweep.Scale, If(sweep.PointScales.Length = 0, Nothing, sweep.PointScales), sweep.Sections, sweep.Inner, If(sweep.Twists.Length <> sweep.Path.Length, Nothing, sweep.Twists))
        BuildProfileCore(parameters, SceneNode.PrimitiveType.SweptCustom, parentId, replaceId)
    End Sub
    Public Sub BuildCustomProfile(parameters As Single(), revolve As Boolean, parentId As Guid, replaceId As Guid) Implements IEditorSession.BuildCustomProfile
        BuildProfileCore(parameters, If(revolve, SceneNode.PrimitiveType.RevolvedCustom, SceneNode.PrimitiveType.ExtrudedCustom), parentId, replaceId)
    End Sub
    Private Sub BuildProfileCore(parameters As Single(), kind As SceneNode.PrimitiveType, parentId As Guid, replaceId As Guid)
        FinishOwnedEditAndRequireIdle()
        ' Parameters are validated against the target primitive kind before any node is looked up.
        Dim problem = PrimitiveCatalog.ValidationError(kind, parameters)
        If problem IsNot Nothing Then Throw New ArgumentException(problem)
        Dim vm = _viewModel.Scene
        ' An empty parent id means the scene's default parent.
        Dim parent = If(parentId = Guid.Empty, vm.GetDefaultParent(), Find(vm.RootNodes, parentId))
        If parent Is Nothing OrElse Not SupportedKind(parent) Then Throw New InvalidOperationException("The chosen parent is no longer available.")
        Dim replacement = If(replaceId = Guid.Empty, Nothing, Find(vm.RootNodes, replaceId))
        ' A replacement id must still name a non-root node that is a custom or swept primitive.
        If replaceId <> Guid.Empty AndAlso (replacement Is Nothing OrElse vm.IsRoot(replacement) OrElse (Not PrimitiveCatalog.IsCustom(replacement.Primitive) AndAlso replacement.Primitive <> SceneNode.PrimitiveType.SweptCustom)) Then Throw New InvalidOperationException("The custom shape is no longer available.")
        ' Replacing or adding happens inside a single ApplyEdit, so either outcome is one scene
        ' edit.
        vm.ApplyEdit(Sub() If replacement IsNot Nothing Then vm.ReplaceWithPrimitive(replacement, kind, parameters) Else vm.AddPrimitive(parent, kind, parameters))
    End Sub

    Public Function SampleCustomProfile(parameters As Single(), revolve As Boolean) As Single() Implements IEditorSession.SampleCustomProfile
        EnsureOpen()
        ' Flattening only reads the given parameters and never touches the scene.
        Return CustomProfile.Flatten(parameters, revolve)
    End Function

    Public Sub CreateChild(parentId As Guid, kind As String) Implements IEditorSession.CreateChild
        FinishOwnedEditAndRequireIdle()
        Dim vm = _viewModel.Scene
        Dim parent = Find(vm.RootNodes, parentId)
        If parent Is Nothing OrElse Not SupportedKind(parent) Then Throw New InvalidOperationException("Choose an attached primitive or group as the parent.")
        ' The kind string picks the creator. Bones, cameras, lights with a "light_" prefix and
        ' groups have their own paths; any other string is read as a primitive name.
        If kind = "bone" Then
            CreateBone(parent)
        ElseIf kind = "camera" OrElse kind.StartsWith("light_", StringComparison.Ordinal) Then
            CreateSceneObject(parent, kind)
        ElseIf kind = "group" Then
            vm.CreateEmptyGroup(parent)
            _viewModel.StatusText = $"Created a group inside '{parent.Name}'."
        Else
            ' ParseKind runs inside the ApplyEdit delegate, so an unknown kind throws from within
            ' that edit call.
            vm.ApplyEdit(Sub()
                             Dim parameters As Single() = Nothing
                             Dim kindValue = ParseKind(kind, parameters)
                             vm.AddPrimitive(parent, kindValue, parameters)
                         End Sub)
            _viewModel.StatusText = $"Added {kind} inside '{parent.Name}'."
        End If
    End Sub

    ''' <summary>
    ''' The primitive a kind names, read case-insensitively as Command reads it, with the
    ''' dimensions a new one of that kind starts with.
    ''' </summary>
    Private Shared Function ParseKind(kind As String, ByRef parameters As Single()) As SceneNode.PrimitiveType
        Dim [type] As SceneNode.PrimitiveType
        ' The enum is parsed without regard to case.
        If Not [Enum].TryParse(Of SceneNode.PrimitiveType)(kind, True, [type]) Then Throw New ArgumentException("Unknown primitive kind.", NameOf(kind))
        ' The new primitive gets the default dimensions for its kind.
        parameters = DefaultPrimitiveParameters([type])
        Return [type]
    End Function

    Public Sub ReparentNode(sourceId As Guid, parentId As Guid, preserveWorld As Boolean) Implements IEditorSession.ReparentNode
        FinishOwnedEditAndRequireIdle()
        Dim vm = _viewModel.Scene
        Dim source = Find(vm.RootNodes, sourceId)
        Dim parent = Find(vm.RootNodes, parentId)
        If source Is Nothing OrElse vm.IsRoot(source) Then Throw New InvalidOperationException("Choose an attached object or subtree to move.")
        If parent Is Nothing OrElse Not SupportedKind(parent) Then Throw New InvalidOperationException("Choose an attached primitive or group as the new parent.")
        ' The walk climbs from the new parent up through its ancestors. Meeting the source on the
        ' way means the move would create a cycle.
        Dim current = parent
        While current IsNot Nothing
            If ReferenceEquals(current, source) Then Throw New InvalidOperationException("An object cannot become a child of itself or one of its descendants.")
            current = vm.GetParent(current)
        End While
        ' Dropping a node on its current parent changes nothing and sets no status text.
        If ReferenceEquals(vm.GetParent(source), parent) Then Return
        Try
            If Not vm.MoveNode(source, parent, -1, preserveWorld) Then Throw New InvalidOperationException("The object could not be moved to this parent.")
        Catch ex As NotSupportedException When preserveWorld
            Throw New NotSupportedException(ex.Message & " Start the drag again, then hold Shift before dropping to keep the local transform.", ex)
        End Try
        ' The status text tells whether the node kept its world placement or its local transform.
        _viewModel.StatusText = $"Moved '{source.Name}' inside '{parent.Name}'{If(preserveWorld, ".", " with its local transform.")}"
    End Sub
End Class
End Namespace
