Imports BradeZo.BradeZo.Core.Export.MeshGeneration
Imports BradeZo.BradeZo.Core.Export.Slicing
Imports BradeZo.BradeZo.Core.Scene.SceneGraph
Imports BradeZo.BradeZo.Core.SDF.Evaluation
Imports BradeZo.BradeZo.Licensing
Imports BradeZo.BradeZo.Utils.IO
Imports BradeZo.BradeZo.ViewModels
Imports BradeZo.BradeZo.Views.Editor

''' <summary>Tests that touch AppLicense share this collection, so they never run side by side.</summary>
<CollectionDefinition("licence", DisableParallelization:=True)>
Public Class LicenceCollection
End Class

''' <summary>A temporary folder for each test, the editor's dialogs, and the scene look-ups the job tests use.</summary>
Public MustInherit Class SceneTestBase
    Implements IDisposable, IFileDialogService, IDocumentInteractionService

    Protected ReadOnly _dir As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "bradezo-" & Guid.NewGuid().ToString("N"))).FullName
    Protected _savePath As String
    Protected ReadOnly _asked As New List(Of String)
    Protected ReadOnly _errors As New List(Of String)

    ' The editor's dialogs: the save dialog answers _savePath and records the name it offered.
    Private Function OpenFilePath(title As String, filter As String) As String Implements IFileDialogService.OpenFilePath
        Return Nothing
    End Function
    Private Function SaveFilePath(title As String, filter As String, name As String) As String Implements IFileDialogService.SaveFilePath
        _asked.Add(name)
        Return _savePath
    End Function
    Private Function ConfirmSaveChanges(name As String) As SaveChangesChoice Implements IDocumentInteractionService.ConfirmSaveChanges
        Return SaveChangesChoice.Cancel
    End Function
    Private Sub ReportError(message As String) Implements IDocumentInteractionService.ReportError
        _errors.Add(message)
    End Sub
    Private Sub NotifyRecovery(message As String) Implements IDocumentInteractionService.NotifyRecovery
    End Sub
    Private Sub NotifyMigration(message As String) Implements IDocumentInteractionService.NotifyMigration
    End Sub

    Public Overridable Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(_dir, True)
    End Sub

    Protected Function NewDocument() As ProjectDocumentService
        Return New ProjectDocumentService(New SceneViewModel(), New AutosaveStore(Path.Combine(_dir, "recovery")))
    End Function

    Protected Shared Function All(nodes As IEnumerable(Of SceneNode)) As IEnumerable(Of SceneNode)
        Return nodes.SelectMany(Function(n) All(n.Children).Prepend(n))
    End Function

    Protected Shared Function Find(nodes As IEnumerable(Of SceneNode), id As Guid) As SceneNode
        Return All(nodes).FirstOrDefault(Function(n) n.NodeId = id)
    End Function

    Protected Shared Function Distance(svm As SceneViewModel, x As Single) As Single
        Return SceneCompiler.Compile(svm.RootNodes).GetDistance(New Vector3(x, 0, 0))
    End Function
End Class

''' <summary>Jobs 1 to 7: start, projects, autosave, undo, adding objects, structure and property edits.</summary>
Public Class SceneJobTests
    Inherits SceneTestBase

    <Fact>
    Public Sub Job01_StartSceneCompiles()
        ' The start scene is the one the DI-built document service makes: a bare "Scene Root".
        Using doc = NewDocument()
            Dim start = SceneCompiler.Compile(doc.Scene.RootNodes)
            Assert.Equal("Scene Root", doc.Scene.RootNodes.Single().Name)
            Assert.Equal(0, start.InstructionCount)
            Assert.True(Single.IsPositiveInfinity(start.GetDistance(Vector3.Zero)))
            Assert.Equal(ProjectLifecycleState.Untitled, doc.State)
            doc.Scene.AddSphere(2.0, "Sphere")
            Assert.Equal(1.0F, Distance(doc.Scene, 3), 3)
        End Using
    End Sub

    <Fact>
    Public Sub Job02_SaveOpenNewProject_DamagedFileFallsBackToBak()
        Dim file1 = Path.Combine(_dir, "a.pmesh"), file2 = Path.Combine(_dir, "b.pmesh")
        Using doc = NewDocument()
            Dim sphere = doc.Scene.AddSphere(1.5, "Ball")
            Assert.True(doc.Save(file1))
            Assert.Equal(ProjectLifecycleState.Clean, doc.State)
            ' Before any autosave there is no recovery folder, and nothing to clean up.
            Assert.Null(doc.CleanupWarning)
            Dim id = doc.DocumentId
            doc.NewDocument()
            Assert.Empty(doc.Scene.RootNodes.Single().Children)
            Assert.Null(doc.CurrentPath)
            Assert.NotEqual(id, doc.DocumentId)
            Assert.Equal(ScenePersistence.SceneLoadStatus.Success, doc.Open(file1).Status)
            Assert.Equal(id, doc.DocumentId)
            Assert.Equal(Path.GetFullPath(file1), doc.CurrentPath)
            Assert.Equal(1.5F, Find(doc.Scene.RootNodes, sphere.NodeId).PrimitiveParameters(0))
            Assert.True(doc.Save(file2)) ' save as
            Assert.Equal(Path.GetFullPath(file2), doc.CurrentPath)

            ' A second save keeps the first as .bak; a damaged primary then opens from it.
            doc.Scene.AddBox(1, 1, 1, "Crate")
            Assert.True(doc.Save(file2))
            File.WriteAllText(file2, "{ ""Version"": 8, ""Roots"": [")
            Dim opened = doc.Open(file2)
            Assert.Equal(ScenePersistence.SceneLoadStatus.RecoveredBackup, opened.Status)
            Assert.Equal(file2 & ".bak", opened.SourcePath)
            Assert.Equal(ProjectLifecycleState.Recovered, doc.State)
            Assert.Equal({"Ball"}, doc.Scene.RootNodes(0).Children.Select(Function(n) n.Name))
            ' Saving over the damaged file leaves the good backup alone.
            Assert.True(doc.Save(file2))
            Assert.Equal({"Ball"}, ScenePersistence.Load(file2 & ".bak")(0).Children.Select(Function(n) n.Name))

            ' A file from a newer version is refused without falling back, and the scene stays.
            File.WriteAllText(file2, "{ ""Version"": 99, ""Roots"": [] }")
            Assert.Equal(ScenePersistence.SceneLoadStatus.UnsupportedVersion, doc.Open(file2).Status)
            Assert.NotNull(doc.LastError)
            Assert.Single(doc.Scene.RootNodes(0).Children)
        End Using
    End Sub

    <Fact>
    Public Sub Job03_AutosaveRecoverDiscard()
        Using crashed = NewDocument(), nextRun = NewDocument(), lastRun = NewDocument()
            Assert.False(crashed.CaptureAutosave())
            Dim sphere = crashed.Scene.AddSphere(1.0, "Unsaved")
            Assert.True(crashed.CaptureAutosave())
            Assert.False(crashed.CaptureAutosave())
            Assert.Empty(crashed.FindRecoveryCandidates())
            Dim candidate = Assert.Single(nextRun.FindRecoveryCandidates())
            Assert.Equal(crashed.DocumentId, candidate.DocumentId)
            Assert.True(nextRun.Recover(candidate).Succeeded)
            Assert.NotNull(Find(nextRun.Scene.RootNodes, sphere.NodeId))
            Assert.Equal(ProjectLifecycleState.Recovered, nextRun.State)
            Assert.Null(nextRun.CurrentPath)
            Assert.True(nextRun.Scene.IsDirty)
            ' The recovered scene autosaves over its snapshot, and saving it removes the snapshot.
            Assert.True(nextRun.CaptureAutosave())
            Assert.Single(lastRun.FindRecoveryCandidates())
            Assert.True(nextRun.Save(Path.Combine(_dir, "kept.pmesh")))
            Assert.Empty(lastRun.FindRecoveryCandidates())
            ' An accepted close removes the session's own snapshot.
            lastRun.Scene.AddBox()
            Assert.True(lastRun.CaptureAutosave())
            Assert.Single(crashed.FindRecoveryCandidates())
            lastRun.DiscardRecovery()
            Assert.Empty(crashed.FindRecoveryCandidates())
        End Using
    End Sub

    <Fact>
    Public Sub Job04_UndoRedoAcrossEditsAndCancelledEdit()
        Dim svm As New SceneViewModel()
        Dim sphere = svm.AddSphere(1.0, "S")
        svm.AddBox(1, 1, 1, "B")
        ' A drag: several changes in one edit make one step.
        Assert.True(svm.BeginEdit())
        sphere.Transform.Position = New Vector3(1, 0, 0)
        sphere.Transform.Position = New Vector3(2, 0, 0)
        svm.CommitEdit()
        ' A cancelled edit and an edit that changes nothing leave no step.
        svm.BeginEdit()
        sphere.PrimitiveParameters = {5.0F}
        svm.CancelEdit()
        Assert.Equal(1.0F, Find(svm.RootNodes, sphere.NodeId).PrimitiveParameters(0))
        svm.BeginEdit()
        svm.CommitEdit()
        ' A change that throws is rolled back whole.
        Assert.Throws(Of InvalidOperationException)(
            Sub() svm.ApplyEdit(Sub()
                                    svm.AddCylinder()
                                    Throw New InvalidOperationException()
                                End Sub))
        Assert.Equal(2, svm.CountObjects(True))

        Assert.True(svm.TryUndo())
        Assert.Equal(Vector3.Zero, Find(svm.RootNodes, sphere.NodeId).Transform.Position)
        Assert.True(svm.TryUndo())
        Assert.Equal(1, svm.CountObjects(True))
        Assert.True(svm.TryUndo())
        Assert.Equal(0, svm.CountObjects(True))
        Assert.False(svm.TryUndo())
        Assert.False(svm.IsDirty)
        For i = 1 To 3 : Assert.True(svm.TryRedo()) : Next
        Assert.False(svm.TryRedo())
        Assert.Equal(New Vector3(2, 0, 0), Find(svm.RootNodes, sphere.NodeId).Transform.Position)
        ' A new edit after an undo drops the redo branch.
        svm.TryUndo()
        svm.AddTorus()
        Assert.False(svm.CanRedo)

        ' Through the editor: a cancelled edit shows the scene's values again, and the next drag moves.
        Using mvm As New MainViewModelMinimal(Me, Me, NewDocument()), editor As New ImGuiEditorSession(mvm)
            Dim ball = mvm.Scene.AddSphere(1.0, "Ball")
            mvm.Scene.ApplyEdit(Sub() ball.Transform.Position = New Vector3(2, 0, 0))
            Assert.Equal(New Vector3(2, 0, 0), editor.Read().Position)
            Assert.True(editor.BeginEdit())
            editor.SetPosition(New Vector3(9, 9, 9))
            editor.CancelEdit()
            Assert.Equal(New Vector3(2, 0, 0), editor.Read().Position)
            Assert.True(editor.BeginEdit())
            Assert.True(editor.SetWorldMatrix(Matrix4x4.CreateTranslation(0, 3, 0)))
            editor.CommitEdit()
            Assert.Equal(New Vector3(0, 3, 0), Find(mvm.Scene.RootNodes, ball.NodeId).Transform.Position)
        End Using
    End Sub

    <Fact>
    Public Sub Job04_KeyAnimationThenUndo()
        Dim svm As New SceneViewModel()
        Dim node = svm.AddSphere(1.0, "S")
        svm.ApplyEdit(Sub() svm.SetKey(node, 0.5F, New Vector3(1, 2, 3), Vector3.Zero, Vector3.One, True))
        Assert.Equal(0.5F, node.Animation.Keys(AnimationChannel.Position).Single().Time)
        Assert.Single(node.Animation.Keys(AnimationChannel.Scale))
        Assert.True(svm.TryUndo())
        Assert.True(Find(svm.RootNodes, node.NodeId).Animation.IsEmpty)
        Assert.True(svm.TryRedo())
        node = Find(svm.RootNodes, node.NodeId)
        Assert.Equal(New Vector3(1, 2, 3), node.Animation.Keys(AnimationChannel.Position).Single().Value)
        ' A zero scale key breaks the animation's limits: the whole edit is rolled back.
        Assert.Throws(Of InvalidOperationException)(Sub() svm.ApplyEdit(Sub() svm.SetKey(node, 1.0F, Vector3.Zero, Vector3.Zero, Vector3.Zero, True)))
        Assert.Single(Find(svm.RootNodes, node.NodeId).Animation.KeyTimes())
    End Sub

    <Fact>
    Public Sub Job05_AddPrimitivesObjectsAndEverySkeletonTemplate()
        Dim svm As New SceneViewModel()
        svm.AddSphere() : svm.AddBox() : svm.AddCylinder() : svm.AddTorus() : svm.AddCapsule() : svm.AddCone()
        svm.AddRoundedBox() : svm.AddEllipsoid() : svm.AddOctahedron() : svm.AddRoundCone() : svm.AddCappedCone()
        svm.AddUnion() : svm.AddSubtract() : svm.AddIntersect() : svm.AddSmoothUnion()
        ' Every other primitive type by name, as the editor's command does (text needs WPF).
        Dim kinds = [Enum].GetValues(Of SceneNode.PrimitiveType)().Where(Function(k) k <> SceneNode.PrimitiveType.ExtrudedText AndAlso PrimitiveCatalog.Defaults(k).Length > 0).ToList()
        For Each kind In kinds
            Assert.Equal(kind, svm.AddExtendedPrimitive(kind).Primitive)
        Next
        svm.CreateEmptyGroup(svm.GetDefaultParent())
        For Each kind In {"camera", "light_point", "light_spot", "light_sun"}
            Dim creator As New ImGuiEditorSession.LightOrCameraCreator With {.ViewModel = svm, .Parent = svm.GetDefaultParent(), .Name = kind, .Kind = kind}
            svm.ApplyEdit(AddressOf creator.CreateCameraOrLight)
        Next
        ' Each skeleton template is built and moved into a group, as the skeleton_<template> command does.
        For Each template In [Enum].GetValues(Of SkeletonTemplate)()
            Dim mover As New ImGuiEditorSession.ChildrenMover(Nothing) With {.ViewModel = svm, .Source = SkeletonTemplates.Build(template)}
            svm.ApplyEdit(AddressOf mover.MoveChildrenToGroup)
            Assert.Equal(SkeletonTemplates.Names(CInt(template)) & " rig", svm.SelectedNode.Name)
            Assert.Contains(svm.SelectedNode.Children, Function(n) n.Kind = SceneNode.SceneNodeKind.Bone)
        Next
        ' Every IK target a bone names is in the scene.
        Assert.All(All(svm.RootNodes).Where(Function(n) n.IkTarget <> Guid.Empty), Sub(n) Assert.NotNull(Find(svm.RootNodes, n.IkTarget)))
        ' A body for the human rig, as skeleton_body builds it: one part per bone.
        Dim human = svm.RootNodes(0).Children.First(Function(n) n.Name = "Human rig")
        Dim body As New ImGuiEditorSession.BodyBuildContext(Nothing) With {.ViewModel = svm, .RigRoot = human, .Parent = human, .CorrectionMatrix = Matrix4x4.Identity}
        body.Bones = All({human}).Where(Function(n) n.Kind = SceneNode.SceneNodeKind.Bone).ToList()
        body.Meshes = SkeletonTemplates.BuildBody(body.Bones.Select(Function(b) (b.Name, svm.GetWorldMatrix(b), b.BoneLength)).ToList())
        svm.ApplyEdit(AddressOf body.BuildBodyGroup)
        Assert.Equal("Human body", svm.SelectedNode.Name)
        Assert.Equal(body.Bones.Count, svm.SelectedNode.Children.Count)

        Dim compiled = SceneCompiler.Compile(svm.RootNodes)
        Assert.Equal(3, compiled.Lights.Count)
        Assert.Equal(1, compiled.Cameras.Count)
        Assert.True(compiled.PrimitiveNodeIds.Count >= 11 + kinds.Count + body.Bones.Count)
        Assert.True(compiled.GetDistance(Vector3.Zero) < 0)

        ' The editor's Add under a row: the six built-in kinds become children with their default sizes.
        Using mvm As New MainViewModelMinimal(Me, Me, NewDocument()), editor As New ImGuiEditorSession(mvm)
            Dim group = mvm.Scene.CreateEmptyGroup(mvm.Scene.GetDefaultParent())
            For Each kind In {"sphere", "box", "cylinder", "torus", "capsule", "cone"}
                editor.CreateChild(group.NodeId, kind)
            Next
            Assert.Equal({"Sphere 1", "Box 1", "Cylinder 1", "Torus 1", "Capsule 1", "Cone 1"}, group.Children.Select(Function(n) n.Name))
            Assert.Equal({1.5F, 1.5F, 1.5F}, group.Children(1).PrimitiveParameters)
        End Using
    End Sub

    <Fact>
    Public Sub Job06_StructureEditsKeepIdsAndWorldTransforms()
        Dim svm As New SceneViewModel()
        Dim root = svm.GetDefaultParent()
        Dim group = svm.CreateEmptyGroup(root)
        svm.ApplyEdit(Sub() group.Transform.Position = New Vector3(5, 0, 0))
        Dim ball = svm.AddSphere(1.0, "Ball")
        svm.ApplyEdit(Sub() ball.Transform.Position = New Vector3(7, 0, 0))
        Dim worldX = Function(n As SceneNode) svm.GetWorldMatrix(n).M41

        ' Move into the group: same node, same world place, new local place.
        Assert.True(svm.MoveNode(ball, group))
        Assert.Same(group, svm.GetParent(ball))
        Assert.Equal(2.0F, ball.Transform.Position.X, 4)
        Assert.Equal(7.0F, worldX(ball), 4)
        Assert.False(svm.MoveNode(group, ball))
        Assert.False(svm.MoveNode(root, group))

        ' Copy/paste: a new id under the selection, the local transform as copied.
        svm.SelectedNode = ball
        Assert.True(svm.CopySelected())
        svm.SelectedNode = root
        Dim pasted = svm.PasteAsChild()
        Assert.Same(root, svm.GetParent(pasted))
        Assert.NotEqual(ball.NodeId, pasted.NodeId)
        Assert.Equal(("Ball", 2.0F), (pasted.Name, pasted.Transform.Position.X))

        ' Duplicate: a sibling with a new id and name, in the same place.
        svm.SelectedNode = ball
        Dim copy = svm.DuplicateSelectedAsSibling()
        Assert.Equal("Ball Copy", copy.Name)
        Assert.Same(group, svm.GetParent(copy))
        Assert.NotEqual(ball.NodeId, copy.NodeId)
        Assert.Equal(7.0F, worldX(copy), 4)

        ' Wrap in a group and ungroup again: the node keeps its place and id.
        Dim wrapper = svm.WrapNodeInGroup(ball)
        Assert.Same(wrapper, group.Children(0))
        Assert.Same(wrapper, svm.GetParent(ball))
        svm.SelectedNode = wrapper
        Assert.True(svm.UngroupSelected())
        Assert.Same(ball, group.Children(0))

        ' Ungroup the moved group: its children land in the root with their world places.
        svm.SelectedNode = group
        Assert.True(svm.UngroupSelected())
        Assert.Equal({"Ball", "Ball Copy"}, root.Children.Take(2).Select(Function(n) n.Name))
        Assert.Equal(7.0F, ball.Transform.Position.X, 4)

        ' Group the root's children, then delete one; the root itself cannot go.
        svm.SelectedNode = root
        Dim grouped = svm.GroupSelectedChildren("All")
        Assert.Same(grouped, root.Children.Single())
        Assert.Equal(3, grouped.Children.Count)
        svm.SelectedNode = ball
        Assert.True(svm.RemoveSelected())
        Assert.Null(Find(svm.RootNodes, ball.NodeId))
        Assert.Same(grouped, svm.SelectedNode)
        svm.SelectedNode = root
        Assert.False(svm.RemoveSelected())
        ' Undo brings the deleted node back with its id.
        svm.TryUndo()
        Assert.NotNull(Find(svm.RootNodes, ball.NodeId))
    End Sub

    <Fact>
    Public Sub Job07_EditPropertiesChangesTheField()
        Dim svm As New SceneViewModel()
        Dim ball = svm.AddSphere(1.0, "Ball")
        Assert.Equal(2.0F, Distance(svm, 3), 3)
        ' A gesture with several setters is one step.
        Dim gesture As New EditGestureSession()
        Assert.True(gesture.Begin(svm))
        ball.PositionX = 0.5F
        ball.PositionX = 1.0F
        ball.PrimitiveParameters = {1.5F}
        gesture.Commit()
        Assert.Equal(0.5F, Distance(svm, 3), 3)
        svm.ApplyEdit(Sub() ball.Transform.Scale = New Vector3(2, 2, 2))
        Assert.Equal(-1.0F, Distance(svm, 3), 3)
        Assert.Equal(1.0F, Distance(svm, 5), 3)
        svm.ApplyEdit(Sub() ball.Elongation = New Vector3(1, 0, 0))
        Assert.Equal(-1.0F, Distance(svm, 5), 3)
        ' A cancelled gesture puts the value back.
        gesture.Begin(svm)
        ball.PrimitiveParameters = {9.0F}
        gesture.Cancel()
        Assert.Equal(-1.0F, Distance(svm, 5), 3)
        ' A value the compiler refuses: negative elongation.
        svm.ApplyEdit(Sub() Find(svm.RootNodes, ball.NodeId).Elongation = New Vector3(-1, 0, 0))
        Assert.Throws(Of SceneCompilationException)(Sub() SceneCompiler.Compile(svm.RootNodes))
        For i = 1 To 4 : svm.TryUndo() : Next
        Assert.Equal(2.0F, Distance(svm, 3), 3)
    End Sub
End Class

''' <summary>Jobs 8 and 9: mesh export and G-code, behind the licence, through the editor's view model.</summary>
<Collection("licence")>
Public Class SceneLicenceTests
    Inherits SceneTestBase

    Public Overrides Sub Dispose()
        AppLicense.UseForTests(False)
        MyBase.Dispose()
    End Sub

    <Fact>
    Public Sub Job08_ExportObjStlBehindLicence()
        Using mvm As New MainViewModelMinimal(Me, Me, NewDocument())
            mvm.Scene.AddSphere(1.0, "Ball")
            Dim box = mvm.Scene.AddBox(1.5, 1.5, 1.5, "Crate")
            mvm.Scene.ApplyEdit(Sub() box.Transform.Position = New Vector3(3, 0, 0))
            Dim settings As New MeshExportSettings With {.Resolution = 20}
            Dim obj = Path.Combine(_dir, "scene.obj"), stl = Path.Combine(_dir, "scene.stl")

            ' Unlicensed: refused before any dialog, reported, nothing written.
            AppLicense.UseForTests(False)
            _savePath = obj
            mvm.ExportMesh(".obj", settings)
            Assert.Empty(_asked)
            Assert.Contains("needs a licence", Assert.Single(_errors))
            Assert.False(File.Exists(obj))

            AppLicense.UseForTests(True)
            Dim scene = DirectCast(mvm.Scene.BuildCombinedSdf(), CompiledScene)
            Dim mesh = AdaptiveTangentSurfingExporter.Export(scene, obj, settings)
            Assert.Equal(0, AdaptiveTangentSurfingExporter.CountOpenEdges(mesh))
            Dim points = Enumerable.Range(0, mesh.VertexCount).Select(Function(i) New Vector3(mesh.Vertices(i * 8), mesh.Vertices(i * 8 + 1), mesh.Vertices(i * 8 + 2))).ToList()
            Dim low = points.Aggregate(Function(a, b) Vector3.Min(a, b)), high = points.Aggregate(Function(a, b) Vector3.Max(a, b))
            ' The scene spans (-1,-1,-1) to (3.75,1,1); the mesh may miss it by less than a grid cell.
            Dim cell = 4.75F / settings.Resolution
            Assert.True(Vector3.Distance(New Vector3(-1, -1, -1), low) < cell, low.ToString())
            Assert.True(Vector3.Distance(New Vector3(3.75F, 1, 1), high) < cell, high.ToString())
            Assert.Equal(points.Distinct().Count(), File.ReadLines(obj).Count(Function(l) l.StartsWith("v ")))
            Assert.Throws(Of NotSupportedException)(Sub() AdaptiveTangentSurfingExporter.Export(scene, Path.Combine(_dir, "scene.ply"), settings))

            ' Licensed, through the editor: an STL of 84 + 50 bytes a triangle, closed.
            _savePath = stl
            mvm.ExportMesh(".stl", settings)
            Assert.Equal("Untitled.stl", _asked.Last())
            Assert.StartsWith("Exported", mvm.StatusText)
            Assert.DoesNotContain("not closed", mvm.StatusText)
            Dim bytes = File.ReadAllBytes(stl)
            Assert.Equal(84 + 50 * BitConverter.ToInt32(bytes, 80), bytes.Length)
        End Using
    End Sub

    <Fact>
    Public Sub Job09_SliceBoxAndWriteGcodeBehindLicence()
        Using mvm As New MainViewModelMinimal(Me, Me, NewDocument())
            mvm.Scene.AddBox(1, 1, 1, "Cube")
            Dim scene = DirectCast(mvm.Scene.BuildCombinedSdf(), CompiledScene)
            Dim settings As New SliceSettings()
            Dim result = SdfSlicer.Slice(scene, settings)
            ' A 1 unit cube at 10 mm a unit with 0.2 mm layers.
            Assert.InRange(result.Layers.Count, 49, 51)
            Assert.Equal(10.0F, result.Layers.Last().Z, 0.3F)
            Assert.Throws(Of ArgumentException)(Sub() SdfSlicer.Slice(scene, New SliceSettings With {.LayerHeight = 0.5F, .LineWidth = 0.4F}))

            Dim gcode = Path.Combine(_dir, "cube.gcode")
            _savePath = gcode
            AppLicense.UseForTests(False)
            mvm.ExportGcode(result, settings)
            Assert.False(File.Exists(gcode))
            Assert.Contains("needs a licence", Assert.Single(_errors))

            AppLicense.UseForTests(True)
            mvm.ExportGcode(result, settings)
            Dim lines = File.ReadAllLines(gcode)
            Assert.Equal("; Sliced from the distance field by BradeZo, with no mesh in between", lines(0))
            Assert.Equal({"M140 S60", "M104 S210", "M190 S60", "M109 S210", "G21", "G28", "G90", "M82", "G92 E0", "M107"}, lines.Skip(3).Take(10))
            Assert.Equal(result.Layers.Count, lines.Count(Function(l) l.StartsWith(";LAYER:")))
            Assert.Equal({"G91", "G1 Z10 F600", "G90", "M107", "M104 S0", "M140 S0", "M84"}, lines.Skip(lines.Length - 7))
            ' Custom start and end code, with the temperatures put in.
            settings.StartGcode = "M117 {nozzle}/{bed}" : settings.EndGcode = "M300" & vbCrLf & "M84"
            SdfSlicer.WriteGcode(result, settings, gcode)
            lines = File.ReadAllLines(gcode)
            Assert.Equal({"; start G-code", "M117 210/60", "G90"}, lines.Skip(3).Take(3))
            Assert.Equal({"; end G-code", "M300", "M84"}, lines.Skip(lines.Length - 3))
            ' Two tools taking turns: tool 0 comes back pulled back and is primed before it prints.
            Dim turns As New SliceResult With {.FilamentByTool = {1.0, 1.0}}
            Dim turn As New SliceLayer With {.Z = 0.2F, .Height = 0.2F}
            For Each tool In {0, 1, 0}
                turn.Paths.Add(New ToolPath({New Vector2(0, 0), New Vector2(10, 0)}, ToolPathKind.Infill, False, tool))
            Next
            turns.Layers.Add(turn)
            SdfSlicer.WriteGcode(turns, New SliceSettings(), gcode)
            lines = File.ReadAllLines(gcode)
            Assert.Equal("G1 E0.8 F2100", lines.Skip(Array.LastIndexOf(lines, "T0")).First(Function(l) l.StartsWith("G1 E")))
        End Using
    End Sub
End Class
