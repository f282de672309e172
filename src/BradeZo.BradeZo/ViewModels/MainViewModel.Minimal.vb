' A WPF view model that exposes the editor's menu commands for a signed-distance-field scene and
' routes each one to a project document service, a scene view model, file dialogs or an
' interaction service for prompts and errors. Commands are created on first read, cached by name,
' and all re-query their CanExecute whenever the scene reports a relevant property change or a
' structure change. Operations that replace the open scene first call TryCloseDocument, which may
' ask to save. Results are written to StatusText, which raises PropertyChanged for binding. Mesh
' and G-code export check the licence before showing a dialog, and Dispose detaches every handler
' before disposing the document service.
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports System.Windows
Imports System.Windows.Input
Imports BradeZo.BradeZo.Utils.Helpers
Imports BradeZo.BradeZo.Utils.IO
Imports BradeZo.BradeZo.Core.Scene.SceneGraph
Imports BradeZo.BradeZo.Core.SDF
Imports BradeZo.BradeZo.Core.SDF.Evaluation
Imports BradeZo.BradeZo.Core.Export.MeshGeneration
Imports BradeZo.BradeZo.Core.Export.Slicing
Imports BradeZo.BradeZo.Licensing

Namespace ViewModels
    Public Class MainViewModelMinimal
        Implements INotifyPropertyChanged, IDisposable

        ''' <summary>
        ''' The scene that commands act on. It starts as the document's scene and changes only
        ''' through the Scene setter, which also attaches the new scene to the document.
        ''' </summary>
        Private _scene As SceneViewModel
        Private _showGizmos As Boolean = True
        ''' <summary>
        ''' Text shown in the status bar until the first command or document message overwrites it.
        ''' </summary>
        Private _statusText As String = "Ready - SdfKit Only Pipeline"
        Private ReadOnly _fileDialogs As IFileDialogService
        Private ReadOnly _documentInteraction As IDocumentInteractionService
        Private ReadOnly _document As ProjectDocumentService
        ''' <summary>
        ''' Cache of command instances keyed by property name, filled lazily by GetCommand.
        ''' RefreshCommands can only reach commands that are already in this cache.
        ''' </summary>
        Private ReadOnly _commands As New Dictionary(Of String, RelayCommand)()

        ''' <summary>
        ''' Raised by ResetCamera; the view model does not move any camera itself, so a listener
        ''' must handle this event.
        ''' </summary>
        Public Event ResetCameraRequested()

        ''' <summary>
        ''' Builds the concrete dialog and interaction services; the other constructors allow these
        ''' to be replaced.
        ''' </summary>
        Public Sub New()
            Me.New(New FileDialogService(), New DocumentInteractionService())
        End Sub

        Public Sub New(fileDialogs As IFileDialogService,
                       documentInteraction As IDocumentInteractionService)
            Me.New(fileDialogs, documentInteraction, New ProjectDocumentService())
        End Sub

        ''' <summary>
        ''' Handlers are attached only after _scene is assigned, so the scene's events can never
        ''' reach a handler before the fields it reads are set.
        ''' </summary>
        Public Sub New(fileDialogs As IFileDialogService,
                       documentInteraction As IDocumentInteractionService,
                       document As ProjectDocumentService)
            If fileDialogs Is Nothing Then Throw New ArgumentNullException(NameOf(fileDialogs))
            If documentInteraction Is Nothing Then Throw New ArgumentNullException(NameOf(documentInteraction))
            If document Is Nothing Then Throw New ArgumentNullException(NameOf(document))
            _fileDialogs = fileDialogs
            _documentInteraction = documentInteraction
            _document = document
            _scene = document.Scene
            ' Only CurrentPath changes are forwarded, and they are re-raised as CurrentFilePath so
            ' bindings on this view model refresh the title and default names.
            AddHandler _document.PropertyChanged, AddressOf OnDocumentChanged
            ' Sets the scene's UseSdfKitPrimitives flag at construction; a scene assigned later
            ' through the Scene setter is not given this flag here.
            _scene.UseSdfKitPrimitives = True
            AddHandler _scene.PropertyChanged, AddressOf OnSceneCommandStateChanged
            AddHandler _scene.SceneStructureChanged, AddressOf OnSceneCommandStructureChanged
        End Sub

        Public ReadOnly Property CurrentFilePath As String
            Get
                Return _document.CurrentPath
            End Get
        End Property

        Public ReadOnly Property Document As ProjectDocumentService
            Get
                Return _document
            End Get
        End Property

        ''' <summary>
        ''' Translates the document's CurrentPath notification into this class's CurrentFilePath
        ''' notification; every other document property change is ignored.
        ''' </summary>
        Private Sub OnDocumentChanged(sender As Object, e As PropertyChangedEventArgs)
            If e.PropertyName = NameOf(ProjectDocumentService.CurrentPath) Then
                OnPropertyChanged(NameOf(CurrentFilePath))
            End If
        End Sub

        ''' <summary>
        ''' When the document reports both an error and a cleanup warning, the warning is assigned
        ''' second, so it is the one left in the status bar.
        ''' </summary>
        Public Sub CaptureAutosave()
            _document.CaptureAutosave()
            If _document.LastError IsNot Nothing Then StatusText = _document.LastError
            If _document.CleanupWarning IsNot Nothing Then StatusText = _document.CleanupWarning
        End Sub

        ''' <summary>
        ''' Sets the status only when at least one recovery snapshot exists, so with none the
        ''' previous status stays. A failure during discovery becomes status text instead of an
        ''' exception.
        ''' </summary>
        Public Sub AnnounceRecovery()
            Try
                Dim candidateCount = _document.FindRecoveryCandidates().Count
                If candidateCount > 0 Then
                    StatusText = $"{candidateCount} recovery snapshot(s) available — File > Recover Autosave"
                End If
            Catch ex As Exception
                StatusText = "Recovery discovery failed: " & ex.Message
            End Try
        End Sub

        ''' <summary>
        ''' Discards recovery snapshots once the caller has accepted closing, so they are not
        ''' offered again.
        ''' </summary>
        Public Sub AcceptClose()
            _document.DiscardRecovery()
        End Sub

        ''' <summary>
        ''' Handlers are removed before the document is disposed so no late scene or document event
        ''' reaches this instance. The scene itself is not disposed here.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            RemoveHandler _scene.PropertyChanged, AddressOf OnSceneCommandStateChanged
            RemoveHandler _scene.SceneStructureChanged, AddressOf OnSceneCommandStructureChanged
            RemoveHandler _document.PropertyChanged, AddressOf OnDocumentChanged
            _document.Dispose()
        End Sub

        ''' <summary>
        ''' Returns True when the caller may replace or close the scene. A clean scene returns True
        ''' without a prompt. Save returns SaveFile's result, so cancelling the Save As dialog
        ''' yields False and aborts the caller. Any choice other than Save or Discard also yields
        ''' False. The prompt shows the file name, or "Untitled" when there is no path yet.
        ''' </summary>
        Public Function TryCloseDocument() As Boolean
            If Not _scene.IsDirty Then Return True
            Select Case _documentInteraction.ConfirmSaveChanges(If(String.IsNullOrWhiteSpace(CurrentFilePath), "Untitled", System.IO.Path.GetFileName(CurrentFilePath)))
                Case SaveChangesChoice.Save : Return SaveFile()
                Case SaveChangesChoice.Discard : Return True
                Case Else : Return False
            End Select
        End Function

        ''' <summary>
        ''' Swapping scenes moves all subscriptions: the old scene's handlers are removed first so
        ''' it can no longer trigger command refreshes, and the document is pointed at the new
        ''' scene. Commands are then refreshed because selection and undo state now come from a
        ''' different scene. Assigning the same instance does nothing and raises nothing.
        ''' </summary>
        Public Property Scene As SceneViewModel
            Get
                Return _scene
            End Get
            Set(value As SceneViewModel)
                If value Is Nothing Then
                    Throw New ArgumentNullException(NameOf(value))
                End If

                If Not ReferenceEquals(_scene, value) Then
                    RemoveHandler _scene.PropertyChanged, AddressOf OnSceneCommandStateChanged
                    RemoveHandler _scene.SceneStructureChanged, AddressOf OnSceneCommandStructureChanged
                    _scene = value
                    _document.AttachScene(value)
                    AddHandler _scene.PropertyChanged, AddressOf OnSceneCommandStateChanged
                    AddHandler _scene.SceneStructureChanged, AddressOf OnSceneCommandStructureChanged
                    OnPropertyChanged(NameOf(Scene))
                    RefreshCommands()
                End If
            End Set
        End Property

        Public Property ShowGizmos As Boolean
            Get
                Return _showGizmos
            End Get
            Set(value As Boolean)
                _showGizmos = value
                OnPropertyChanged(NameOf(ShowGizmos))
            End Set
        End Property

        ''' <summary>
        ''' Always True, whatever the scene's own flag says.
        ''' </summary>
        Public ReadOnly Property UseSdfKitPrimitives As Boolean
            Get
                Return True
            End Get
        End Property

        Public Property StatusText As String
            Get
                Return _statusText
            End Get
            Set(value As String)
                _statusText = value
                OnPropertyChanged(NameOf(StatusText))
            End Set
        End Property

        ''' <summary>
        ''' Each command property returns the same cached RelayCommand on every read, so the view
        ''' binds to one instance per command.
        ''' </summary>
        Public ReadOnly Property NewSceneCommand As ICommand
            Get
                Return GetCommand("NewSceneCommand", Function() New RelayCommand(AddressOf NewScene))
            End Get
        End Property

        Public ReadOnly Property OpenFileCommand As ICommand
            Get
                Return GetCommand("OpenFileCommand", Function() New RelayCommand(AddressOf OpenFile))
            End Get
        End Property

        Public ReadOnly Property RecoverAutosaveCommand As ICommand
            Get
                Return GetCommand("RecoverAutosaveCommand", Function() New RelayCommand(AddressOf RecoverAutosave))
            End Get
        End Property

        Private Sub RecoverAutosave()
            Try
                Dim recovery = TryCast(_documentInteraction, IRecoveryInteractionService)
                If recovery Is Nothing Then Return
                Dim candidate = recovery.ChooseRecovery(_document.FindRecoveryCandidates())
                If candidate Is Nothing OrElse Not TryCloseDocument() Then Return
                Dim result = _document.Recover(candidate)
                If Not result.Succeeded Then
                    _documentInteraction.ReportError(result.Message)
                    Return
                End If

                StatusText = "Recovered autosave; use Save As to keep your work"
                _documentInteraction.NotifyRecovery(StatusText)
            Catch ex As Exception
                StatusText = "Failed to recover autosave: " & ex.Message
                _documentInteraction.ReportError(StatusText)
            End Try
        End Sub

        Public ReadOnly Property SaveFileCommand As ICommand
            Get
                Return GetCommand("SaveFileCommand", Function() New RelayCommand(AddressOf SaveFile))
            End Get
        End Property

        Public ReadOnly Property SaveAsFileCommand As ICommand
            Get
                Return GetCommand("SaveAsFileCommand", Function() New RelayCommand(AddressOf SaveFileAs))
            End Get
        End Property

        ''' <summary>
        ''' Uses the null-conditional operator, so nothing happens when there is no current
        ''' application or main window.
        ''' </summary>
        Public ReadOnly Property ExitCommand As ICommand
            Get
                Return GetCommand("ExitCommand", Function() New RelayCommand(Sub(parameter)
                                                                                  Application.Current?.MainWindow?.Close()
                                                                              End Sub))
            End Get
        End Property

        ''' <summary>
        ''' The CanExecute lambda reads the _scene field when it is evaluated, not a captured scene,
        ''' so after a Scene swap it reports the new scene's undo state.
        ''' </summary>
        Public ReadOnly Property UndoCommand As ICommand
            Get
                Return GetCommand("UndoCommand",
                                  Function()
                                      Return New RelayCommand(AddressOf Undo,
                                                              Function(parameter) _scene.CanUndo)
                                  End Function)
            End Get
        End Property

        Public ReadOnly Property RedoCommand As ICommand
            Get
                Return GetCommand("RedoCommand",
                                  Function()
                                      Return New RelayCommand(AddressOf Redo,
                                                              Function(parameter) _scene.CanRedo)
                                  End Function)
            End Get
        End Property

        ''' <summary>
        ''' Copy and Delete share CanEditSelection, so both are disabled for no selection and for
        ''' the root node.
        ''' </summary>
        Public ReadOnly Property CopyCommand As ICommand
            Get
                Return GetCommand("CopyCommand",
                                  Function()
                                      Return New RelayCommand(AddressOf CopySelected,
                                                              Function(parameter) CanEditSelection())
                                  End Function)
            End Get
        End Property

        ''' <summary>
        ''' Paste enablement comes entirely from the scene's CanPaste, independent of the current
        ''' selection.
        ''' </summary>
        Public ReadOnly Property PasteCommand As ICommand
            Get
                Return GetCommand("PasteCommand",
                                  Function()
                                      Return New RelayCommand(AddressOf Paste,
                                                              Function(parameter) _scene.CanPaste)
                                  End Function)
            End Get
        End Property

        Public ReadOnly Property DeleteSelectedCommand As ICommand
            Get
                Return GetCommand("DeleteSelectedCommand",
                                  Function()
                                      Return New RelayCommand(AddressOf DeleteSelected,
                                                              Function(parameter) CanEditSelection())
                                  End Function)
            End Get
        End Property

        Public ReadOnly Property CreateSphereCommand As ICommand
            Get
                Return GetCommand("CreateSphereCommand", Function() New RelayCommand(AddressOf CreateSphere))
            End Get
        End Property

        Public ReadOnly Property CreateBoxCommand As ICommand
            Get
                Return GetCommand("CreateBoxCommand", Function() New RelayCommand(AddressOf CreateBox))
            End Get
        End Property

        Public ReadOnly Property CreateCylinderCommand As ICommand
            Get
                Return GetCommand("CreateCylinderCommand", Function() New RelayCommand(AddressOf CreateCylinder))
            End Get
        End Property

        Public ReadOnly Property CreateTorusCommand As ICommand
            Get
                Return GetCommand("CreateTorusCommand", Function() New RelayCommand(AddressOf CreateTorus))
            End Get
        End Property

        Public ReadOnly Property CreateCapsuleCommand As ICommand
            Get
                Return GetCommand("CreateCapsuleCommand", Function() New RelayCommand(AddressOf CreateCapsule))
            End Get
        End Property

        Public ReadOnly Property CreateConeCommand As ICommand
            Get
                Return GetCommand("CreateConeCommand", Function() New RelayCommand(AddressOf CreateCone))
            End Get
        End Property

        ''' <summary>
        ''' Union, Subtract and Intersect are enabled only when CanSetBoolean holds, that is, when a
        ''' non-root primitive is selected.
        ''' </summary>
        Public ReadOnly Property CreateUnionCommand As ICommand
            Get
                Return GetCommand("CreateUnionCommand",
                                  Function()
                                      Return New RelayCommand(AddressOf CreateUnion,
                                                              Function(parameter) CanSetBoolean())
                                  End Function)
            End Get
        End Property

        Public ReadOnly Property CreateSubtractCommand As ICommand
            Get
                Return GetCommand("CreateSubtractCommand",
                                  Function()
                                      Return New RelayCommand(AddressOf CreateSubtract,
                                                              Function(parameter) CanSetBoolean())
                                  End Function)
            End Get
        End Property

        Public ReadOnly Property CreateIntersectCommand As ICommand
            Get
                Return GetCommand("CreateIntersectCommand",
                                  Function()
                                      Return New RelayCommand(AddressOf CreateIntersect,
                                                              Function(parameter) CanSetBoolean())
                                  End Function)
            End Get
        End Property

        ''' <summary>
        ''' Group is enabled per CanGroup, which may look at the first root node when nothing is
        ''' selected.
        ''' </summary>
        Public ReadOnly Property GroupCommand As ICommand
            Get
                Return GetCommand("GroupCommand",
                                  Function()
                                      Return New RelayCommand(AddressOf GroupSelected,
                                                              Function(parameter) CanGroup())
                                  End Function)
            End Get
        End Property

        Public ReadOnly Property ResetCameraCommand As ICommand
            Get
                Return GetCommand("ResetCameraCommand", Function() New RelayCommand(AddressOf ResetCamera))
            End Get
        End Property

        Public ReadOnly Property AboutCommand As ICommand
            Get
                Return GetCommand("AboutCommand", Function() New RelayCommand(AddressOf ShowAbout))
            End Get
        End Property

        ''' <summary>
        ''' The factory runs only on the first request for a name. Example: the first read of
        ''' UndoCommand builds and stores a command; later reads return that instance, so the view
        ''' and RefreshCommands always talk to the same object.
        ''' </summary>
        Private Function GetCommand(name As String, factory As Func(Of RelayCommand)) As ICommand
            Dim command As RelayCommand = Nothing
            If Not _commands.TryGetValue(name, command) Then
                command = factory()
                _commands.Add(name, command)
            End If
            Return command
        End Function

        ''' <summary>
        ''' False when nothing is selected; otherwise false only for the node the scene reports as
        ''' root.
        ''' </summary>
        Private Function CanEditSelection() As Boolean
            Return _scene.SelectedNode IsNot Nothing AndAlso Not _scene.IsRoot(_scene.SelectedNode)
        End Function

        ''' <summary>
        ''' Falls back to the first root node when nothing is selected, and is False when there are
        ''' no root nodes either. The target must be a non-primitive node with at least one child.
        ''' Example: a group with two children qualifies, while a primitive never does, whatever
        ''' children it has.
        ''' </summary>
        Private Function CanGroup() As Boolean
            Dim target = If(_scene.SelectedNode, _scene.RootNodes.FirstOrDefault())
            Return target IsNot Nothing AndAlso
                target.Kind <> SceneNode.SceneNodeKind.Primitive AndAlso
                target.Children.Count > 0
        End Function

        Private Function CanSetBoolean() As Boolean
            ' AndAlso short-circuits, so Kind is read only after CanEditSelection has confirmed
            ' that SelectedNode is not Nothing.
            Return CanEditSelection() AndAlso _scene.SelectedNode.Kind = SceneNode.SceneNodeKind.Primitive
        End Function

        ''' <summary>
        ''' Only the listed scene properties affect command enablement; other scene property changes
        ''' do not trigger a refresh.
        ''' </summary>
        Private Sub OnSceneCommandStateChanged(sender As Object, e As PropertyChangedEventArgs)
            Select Case e.PropertyName
                Case NameOf(SceneViewModel.SelectedNode),
                     NameOf(SceneViewModel.CanUndo),
                     NameOf(SceneViewModel.CanRedo),
                     NameOf(SceneViewModel.CanPaste),
                     NameOf(SceneViewModel.RootNodes),
                     NameOf(SceneViewModel.IsDirty)
                    RefreshCommands()
            End Select
        End Sub

        Private Sub RefreshCommands()
            ' Enumerates a snapshot of the commands. A CanExecuteChanged handler that reads a
            ' command property not yet created would add to _commands, which would throw if the
            ' live collection were being enumerated.
            For Each command As RelayCommand In _commands.Values.ToArray()
                command.RaiseCanExecuteChanged()
            Next
        End Sub

        ''' <summary>
        ''' Structural changes such as added or removed nodes can change CanGroup and
        ''' CanEditSelection results without any listed property changing, so they also refresh all
        ''' commands.
        ''' </summary>
        Private Sub OnSceneCommandStructureChanged(sender As Object, e As EventArgs)
            RefreshCommands()
        End Sub

        ''' <summary>
        ''' If the user cancels the save prompt, the current scene is left untouched and the status
        ''' is not changed.
        ''' </summary>
        Private Sub NewScene()
            If Not TryCloseDocument() Then Return
            _document.NewDocument()
            StatusText = "New scene"
        End Sub

        Private Sub OpenFile()
            Dim path = _fileDialogs.OpenFilePath(
                "Open BradeZo Scene",
                "BradeZo scenes (*.pmesh)|*.pmesh|JSON files (*.json)|*.json|All files (*.*)|*.*")

            ' A cancelled dialog returns an empty or null path and ends the command silently.
            If String.IsNullOrWhiteSpace(path) Then Return

            Try
                ' The file is loaded and checked before the save prompt, so an unreadable file is
                ' reported without asking the user to close the current scene. On success the
                ' document then opens the same path again.
                Dim result = ScenePersistence.LoadWithResult(path)
                If Not result.Succeeded Then
                    StatusText = result.Message
                    _documentInteraction.ReportError(result.Message)
                    Return
                End If

                If Not TryCloseDocument() Then Return
                result = _document.Open(path)
                If Not result.Succeeded Then
                    StatusText = result.Message
                    _documentInteraction.ReportError(result.Message)
                    Return
                End If

                ' Later messages overwrite earlier ones, so the status ends as recovered, else
                ' migrated, else opened. Example: a file that was migrated and also restored from
                ' backup ends with "Recovered project for …", and both the migration and recovery
                ' notifications are shown.
                StatusText = "Opened " & System.IO.Path.GetFileName(path)
                If result.Warnings.Count > 0 Then
                    StatusText = "Migrated " & System.IO.Path.GetFileName(path) & "; review before saving"
                    _documentInteraction.NotifyMigration(String.Join(Environment.NewLine, result.Warnings))
                End If
                ' Either a RecoveredBackup load status or a non-null Recovery value counts as a
                ' recovered load.
                If result.Status = ScenePersistence.SceneLoadStatus.RecoveredBackup OrElse result.Recovery IsNot Nothing Then
                    StatusText = "Recovered project for " & System.IO.Path.GetFileName(path)
                    _documentInteraction.NotifyRecovery(result.Message & " Save the recovered scene to keep your work.")
                End If
            Catch ex As Exception
                StatusText = "Failed to open scene: " & ex.Message
                _documentInteraction.ReportError(StatusText)
            End Try
        End Sub

        ''' <summary>
        ''' A document without a path has never been saved, so saving falls through to Save As.
        ''' </summary>
        Private Function SaveFile() As Boolean
            If String.IsNullOrWhiteSpace(CurrentFilePath) Then
                Return SaveFileAs()
            End If

            Return SaveToPath(CurrentFilePath)
        End Function

        ''' <summary>
        ''' Offers the current file name, or "Untitled.pmesh", as the default. Returns False when
        ''' the dialog is cancelled or the write fails, which TryCloseDocument passes on to stop the
        ''' pending close.
        ''' </summary>
        Private Function SaveFileAs() As Boolean
            Dim path = _fileDialogs.SaveFilePath(
                "Save BradeZo Scene",
                "BradeZo scenes (*.pmesh)|*.pmesh|JSON files (*.json)|*.json",
                If(String.IsNullOrWhiteSpace(CurrentFilePath), "Untitled.pmesh", System.IO.Path.GetFileName(CurrentFilePath)))

            If String.IsNullOrWhiteSpace(path) Then Return False
            If Not SaveToPath(path) Then Return False

            Return True
        End Function

        ''' <summary>Require the current license to permit something; on refusal report it through the document-interaction service.</summary>
        Private Function RequireLicence(what As String) As Boolean
            ' Only LicenseRequiredException is turned into a False result with a status and an
            ' error report; any other exception from Require propagates to the caller.
            Try
                AppLicense.Current.Require(what)
                Return True
            Catch ex As LicenseRequiredException
                StatusText = ex.Message
                _documentInteraction.ReportError(ex.Message)
                Return False
            End Try
        End Function

        ''' <summary>Extract the scene's signed-distance field and write a polygon mesh to a user-chosen path.</summary>
        Public Sub ExportMesh(extension As String, Optional settings As MeshExportSettings = Nothing)
            ' Any extension other than ".obj" or ".stl" throws. The licence is checked before the
            ' save dialog, so a refused user never sees the dialog.
            If extension <> ".obj" AndAlso extension <> ".stl" Then Throw New ArgumentOutOfRangeException(NameOf(extension))
            If Not RequireLicence("Exporting meshes") Then Return

            ' Example: for a current file "chair.pmesh" and extension ".stl" the suggested name is
            ' "chair.stl"; with no current file it is "Untitled.stl".
            Dim defaultName = If(String.IsNullOrWhiteSpace(CurrentFilePath), "Untitled", System.IO.Path.GetFileNameWithoutExtension(CurrentFilePath)) & extension
            Dim filter = If(extension = ".obj", "Wavefront OBJ (*.obj)|*.obj", "Binary STL (*.stl)|*.stl")
            Dim path = _fileDialogs.SaveFilePath("Export BradeZo geometry", filter, defaultName)
            If String.IsNullOrWhiteSpace(path) Then Return

            Try
                ' Export needs a CompiledScene; any other ISdf result, or Nothing, becomes an
                ' exception that the catch below reports like any export failure.
                Dim compiled = TryCast(_scene.BuildCombinedSdf(), CompiledScene)
                If compiled Is Nothing Then Throw New InvalidOperationException("The scene could not be compiled for mesh export.")
                ' A null settings argument falls back to a default MeshExportSettings instance.
                Dim mesh = AdaptiveTangentSurfingExporter.Export(compiled, path, If(settings, New MeshExportSettings()))
                StatusText = $"Exported {mesh.TriangleCount:N0} triangles to {System.IO.Path.GetFileName(path)}"
                Dim openEdges = AdaptiveTangentSurfingExporter.CountOpenEdges(mesh)
                ' The warning is appended to the success message rather than replacing it.
                ' Example: 1 open edge gives "1 open edge", while 3 give "3 open edges".
                If openEdges > 0 Then StatusText &= $". Warning: the mesh is not closed ({openEdges:N0} open edge{If(openEdges = 1, "", "s")}); try a finer resolution or another meshing method."
            Catch ex As Exception
                StatusText = "Failed to export mesh: " & ex.Message
                _documentInteraction.ReportError(StatusText)
            End Try
        End Sub

        ''' <summary>
        ''' Returns the dialog result unchanged; callers must handle an empty or null path from a
        ''' cancelled dialog.
        ''' </summary>
        Public Function PickModelPath() As String
            Return _fileDialogs.OpenFilePath(
                        "Import a skeletal mesh",
                        "3D models (*.fbx;*.glb;*.gltf;*.dae;*.obj;*.3ds;*.blend)|*.fbx;*.glb;*.gltf;*.dae;*.obj;*.3ds;*.blend|All files (*.*)|*.*")
        End Function

        Public Function PickAnimationPath() As String
            Return _fileDialogs.OpenFilePath(
                        "Import an animation",
                        "Animations (*.fbx;*.glb;*.gltf;*.dae;*.bvh)|*.fbx;*.glb;*.gltf;*.dae;*.bvh|All files (*.*)|*.*")
        End Function

        Public Function PickTexturePath() As String
            Return _fileDialogs.OpenFilePath(
                        "Choose a texture image",
                        "Images (*.png;*.jpg;*.jpeg;*.bmp;*.tif;*.tiff)|*.png;*.jpg;*.jpeg;*.bmp;*.tif;*.tiff|All files (*.*)|*.*")
        End Function

        Public Function PickEnvironmentPath() As String
            Return _fileDialogs.OpenFilePath(
                                        "Choose an environment picture",
                                        "Environment pictures (*.hdr;*.png;*.jpg;*.jpeg;*.bmp;*.tif;*.tiff)|*.hdr;*.png;*.jpg;*.jpeg;*.bmp;*.tif;*.tiff|All files (*.*)|*.*")
        End Function
        ''' <summary>Pick a path for a rendered picture, or (with <paramref name="video"/>) a rendered animation movie.</summary>
        Public Function PickRenderPath(video As Boolean) As String
            ' The default name uses the current file name without its extension, with .mp4 for
            ' video and .png otherwise.
            Dim baseName = If(String.IsNullOrWhiteSpace(CurrentFilePath), "Untitled", System.IO.Path.GetFileNameWithoutExtension(CurrentFilePath))
            Return If(video,
                      _fileDialogs.SaveFilePath("Render animation to a video", "MP4 video (*.mp4)|*.mp4", baseName & ".mp4"),
                      _fileDialogs.SaveFilePath("Save rendered picture",
                                                "PNG image (*.png)|*.png|JPEG image (*.jpg)|*.jpg|TIFF image (*.tif)|*.tif|Bitmap (*.bmp)|*.bmp|OpenEXR light, before the tone curve (*.exr)|*.exr",
                                                baseName & ".png"))
        End Function

        ''' <summary>Pick the bake set manifest path used for decal and sprite export.</summary>
        Public Function PickBakePath() As String
            ' Example: for "chair.pmesh" the suggested manifest name is "chair_decal.json".
            Dim baseName = If(String.IsNullOrWhiteSpace(CurrentFilePath), "Untitled", System.IO.Path.GetFileNameWithoutExtension(CurrentFilePath))
            Return _fileDialogs.SaveFilePath("Save decal / sprite image set", "Bake manifest (*.json)|*.json", baseName & "_decal.json")
        End Function

        ''' <summary>Slice the scene's signed-distance field into printable layers.</summary>
        Public Function SliceForPrinting(settings As SliceSettings) As SliceResult
            Dim compiled = TryCast(_scene.BuildCombinedSdf(), CompiledScene)
            If compiled Is Nothing Then Throw New InvalidOperationException("The scene could not be compiled for slicing.")
            Dim result = SdfSlicer.Slice(compiled, settings)
            StatusText = $"Sliced {result.Layers.Count:N0} layers: {result.FilamentLength / 1000.0:0.00} m of filament, about {result.PrintSeconds / 60.0:0} min"
            Return result
        End Function

        ''' <summary>Write a sliced scene to G-code at a user-chosen path.</summary>
        Public Sub ExportGcode(result As SliceResult, settings As SliceSettings)
            If Not RequireLicence("Exporting G-code") Then Return
            Dim defaultName = If(String.IsNullOrWhiteSpace(CurrentFilePath), "Untitled", System.IO.Path.GetFileNameWithoutExtension(CurrentFilePath)) & ".gcode"
            Dim path = _fileDialogs.SaveFilePath("Export G-code for printing", "G-code (*.gcode)|*.gcode", defaultName)
            If String.IsNullOrWhiteSpace(path) Then Return

            Try
                SdfSlicer.WriteGcode(result, settings, path)
                StatusText = $"Wrote {result.Layers.Count:N0} layers to {System.IO.Path.GetFileName(path)}"
            Catch ex As Exception
                StatusText = "Failed to write G-code: " & ex.Message
                _documentInteraction.ReportError(StatusText)
            End Try
        End Sub

        ''' <summary>
        ''' A False result from the document is turned into an IOException so it takes the same
        ''' status and report path as a thrown error, using the document's LastError text when
        ''' available. A cleanup warning is appended to the success message instead of failing the
        ''' save.
        ''' </summary>
        Private Function SaveToPath(path As String) As Boolean
            Try
                If Not _document.Save(path) Then Throw New System.IO.IOException(If(_document.LastError, "Project could not be saved."))
                StatusText = "Saved " & System.IO.Path.GetFileName(path)
                If _document.CleanupWarning IsNot Nothing Then StatusText &= "; " & _document.CleanupWarning

                Return True
            Catch ex As Exception
                StatusText = "Failed to save scene: " & ex.Message
                _documentInteraction.ReportError(StatusText)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' The status reflects TryUndo's return value, so an empty history shows "Nothing to undo"
        ''' rather than an error.
        ''' </summary>
        Private Sub Undo()
            StatusText = If(_scene.TryUndo(), "Undo complete", "Nothing to undo")
        End Sub

        Private Sub Redo()
            StatusText = If(_scene.TryRedo(), "Redo complete", "Nothing to redo")
        End Sub

        Private Sub CopySelected()
            StatusText = If(_scene.CopySelected(), "Copied selection", "Nothing to copy")
        End Sub

        ''' <summary>
        ''' The clipboard content is pasted as a child; a Nothing result means nothing was pasted,
        ''' and otherwise the new node's name is shown.
        ''' </summary>
        Private Sub Paste()
            Dim pasted = _scene.PasteAsChild()
            StatusText = If(pasted Is Nothing, "Nothing to paste", "Pasted " & pasted.Name)
        End Sub

        ''' <summary>
        ''' Grouping errors go only to the status bar; unlike file operations, no error dialog is
        ''' shown.
        ''' </summary>
        Private Sub GroupSelected()
            Try
                Dim groupNode = _scene.GroupSelectedChildren("Group")
                StatusText = If(groupNode Is Nothing, "Nothing to group", "Grouped selected children")
            Catch ex As Exception
                StatusText = "Failed to group: " & ex.Message
            End Try
        End Sub
        ''' <summary>
        ''' Each create command adds a primitive with fixed default dimensions and, like the other
        ''' editing commands, reports failures only in the status bar.
        ''' </summary>
        Private Sub CreateSphere()
            Try
                _scene.AddSphere(2.0, "Sphere")
                StatusText = "Created SdfKit sphere"
            Catch ex As Exception
                StatusText = "Failed to create sphere: " & ex.Message
            End Try
        End Sub

        Private Sub CreateBox()
            Try
                _scene.AddBox(1.5, 1.5, 1.5, "Box")
                StatusText = "Created SdfKit box"
            Catch ex As Exception
                StatusText = "Failed to create box: " & ex.Message
            End Try
        End Sub
        Private Sub CreateCylinder()
            Try
                _scene.AddCylinder(1.0, 2.0, "Cylinder")
                StatusText = "Created SdfKit cylinder"
            Catch ex As Exception
                StatusText = "Failed to create cylinder: " & ex.Message
            End Try
        End Sub
        Private Sub CreateTorus()
            Try
                _scene.AddTorus(2.0, 0.5)
                StatusText = "Created SdfKit torus"
            Catch ex As Exception
                StatusText = "Failed to create torus: " & ex.Message
            End Try
        End Sub
        Private Sub CreateCapsule()
            Try
                _scene.AddCapsule(1.0, 2.0)
                StatusText = "Created SdfKit capsule"

            Catch ex As Exception
                StatusText = "Failed to create capsule: " & ex.Message
            End Try
        End Sub
        Private Sub CreateCone()
            Try
                _scene.AddCone(2.0, 1.0)
                StatusText = "Created SdfKit cone"
            Catch ex As Exception
                StatusText = "Failed to create cone: " & ex.Message
            End Try
        End Sub


        ''' <summary>
        ''' CanSetBoolean is checked again here because Execute can be invoked without a prior
        ''' CanExecute check. The mode is set inside a lambda passed to ApplyEdit, so the scene runs
        ''' the assignment within its own edit handling.
        ''' </summary>
        Private Sub CreateUnion()
            Try
                Dim targetNode = If(CanSetBoolean(), _scene.SelectedNode, Nothing)
                If targetNode IsNot Nothing Then
                    _scene.ApplyEdit(Sub() targetNode.BooleanOperation = SceneNode.BooleanMode.Union)
                    StatusText = $"Set '{targetNode.Name}' to Union mode"
                Else
                    StatusText = "No primitive found to set Union mode"
                End If
            Catch ex As Exception
                StatusText = "Failed to set Union mode: " & ex.Message
            End Try
        End Sub

        ''' <summary>
        ''' Follows the same pattern as CreateUnion with the Subtract mode.
        ''' </summary>
        Private Sub CreateSubtract()
            Try
                Dim targetNode = If(CanSetBoolean(), _scene.SelectedNode, Nothing)
                If targetNode IsNot Nothing Then
                    _scene.ApplyEdit(Sub() targetNode.BooleanOperation = SceneNode.BooleanMode.Subtract)
                    StatusText = $"Set '{targetNode.Name}' to Subtract mode"
                Else
                    StatusText = "No primitive found to set Subtract mode"
                End If
            Catch ex As Exception
                StatusText = "Failed to set Subtract mode: " & ex.Message
            End Try
        End Sub

        ''' <summary>
        ''' Follows the same pattern as CreateUnion with the Intersect mode.
        ''' </summary>
        Private Sub CreateIntersect()
            Try
                Dim targetNode = If(CanSetBoolean(), _scene.SelectedNode, Nothing)
                If targetNode IsNot Nothing Then
                    _scene.ApplyEdit(Sub() targetNode.BooleanOperation = SceneNode.BooleanMode.Intersect)
                    StatusText = $"Set '{targetNode.Name}' to Intersect mode"
                Else
                    StatusText = "No primitive found to set Intersect mode"
                End If
            Catch ex As Exception
                StatusText = "Failed to set Intersect mode: " & ex.Message
            End Try
        End Sub

        ''' <summary>
        ''' Repeats the CanEditSelection checks so each refusal gets its own status message when the
        ''' command runs anyway.
        ''' </summary>
        Private Sub DeleteSelected()
            Try
                If _scene.SelectedNode Is Nothing Then
                    StatusText = "No object selected to delete"
                    Return
                End If

                If _scene.IsRoot(_scene.SelectedNode) Then
                    StatusText = "Cannot delete Scene Root"
                    Return
                End If

                ' The name is read before removal because the selected node is gone once
                ' RemoveSelected succeeds.
                Dim nodeName = _scene.SelectedNode.Name
                If _scene.RemoveSelected() Then
                    StatusText = $"Deleted '{nodeName}'"
                Else
                    StatusText = $"Failed to delete '{nodeName}'"
                End If
            Catch ex As Exception
                StatusText = "Failed to delete: " & ex.Message
            End Try
        End Sub
        ''' <summary>
        ''' Build the combined scene SDF.
        ''' </summary>
        Public Function BuildCombinedSdf() As ISdf
            Return _scene.BuildCombinedSdf()
        End Function

        ''' <summary>
        ''' The status is set whether or not any handler is attached to ResetCameraRequested.
        ''' </summary>
        Private Sub ResetCamera()
            RaiseEvent ResetCameraRequested()
            StatusText = "Camera reset to default position"
        End Sub

        ''' <summary>
        ''' Shows a modal message box directly rather than going through the interaction service
        ''' that handles errors and prompts.
        ''' </summary>
        Private Sub ShowAbout()
            MessageBox.Show(
                "BradeZo - SDF Modeling Application" & vbCrLf & vbCrLf &
                "A professional SDF-based 3D modeling tool with SdfKit integration." & vbCrLf & vbCrLf &
                "Features:" & vbCrLf &
                "• Real-time SDF primitive creation and editing" & vbCrLf &
                "• SdfKit integration for optimized performance" & vbCrLf &
                "• Advanced raymarching renderer" & vbCrLf &
                "• Material Design interface" & vbCrLf & vbCrLf &
                "Version: 1.0 (SdfKit Integration Build)" & vbCrLf &
                "© 2024 BradeZo Development Team",
                "About BradeZo",
                MessageBoxButton.OK,
                MessageBoxImage.Information)
        End Sub
        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
        ''' <summary>
        ''' CallerMemberName would supply the calling property's name, but every call in this class
        ''' passes NameOf explicitly.
        ''' </summary>
        Protected Sub OnPropertyChanged(<CallerMemberName> Optional propertyName As String = "")
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
End Namespace
