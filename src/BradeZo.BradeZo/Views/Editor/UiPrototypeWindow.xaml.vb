' Hosts the editor in a WPF window, where a D3D11Host draws an ImGuiEditorSession built over the
' given view model. Once the window has loaded, a RenderLoop calls Frame on every frame. Frame
' compiles and uploads the scene again only when the scene object, its revision or the pose time
' has changed since the last upload; otherwise it just ticks the host. A window that owns its view
' model also announces recovery, autosaves every minute, asks the view model before it closes, and
' disposes it afterwards.
Option Strict On
Option Explicit On

Imports System.IO
Imports System.Windows
Imports System.Windows.Threading
Imports BradeZo.BradeZo.Core.Scene.SceneGraph
Imports BradeZo.BradeZo.Core.SDF.Evaluation
Imports BradeZo.Core.Rendering
Imports BradeZo.BradeZo.Core.Rendering.D3D
Imports BradeZo.BradeZo.ViewModels

Namespace Views.Editor
Public NotInheritable Class UiPrototypeWindow
    Inherits Window
    Private ReadOnly _vm As MainViewModelMinimal
    Private ReadOnly _ownsViewModel As Boolean
    Private ReadOnly _session As ImGuiEditorSession
    Private ReadOnly _host As D3D11Host = New D3D11Host()
    Private ReadOnly _autosaveTimer As DispatcherTimer = New DispatcherTimer(DispatcherPriority.Background) With {
        .Interval = TimeSpan.FromMinutes(1)}
    Private _loop As RenderLoop
    Private _lastScene As SceneViewModel
    ''' <summary>
    ''' Together with _lastScene and _poseTime, forms the key Frame compares to decide whether the
    ''' uploaded scene is out of date.
    ''' </summary>
    Private _revision As Guid
    Private _poseTime As Single
    ''' <summary>
    ''' True only after the latest compile and upload succeeded, so the host's texture diagnostic
    ''' never replaces a stale-scene message.
    ''' </summary>
    Private _sceneUploadValid As Boolean
    Private _initializationFailed As Boolean
    Private _closed As Boolean

    ''' <summary>
    ''' Starts the window at 1280x800, clamped to the work area, and keeps the minimum size no
    ''' larger than that. For example, a 1024x400 work area gives a 1024x400 window with MinWidth
    ''' 900 and MinHeight 400. With no workspace path given, editor-workspace.json under local
    ''' application data is used.
    ''' </summary>
    Public Sub New(vm As MainViewModelMinimal, Optional workspacePath As String = Nothing, Optional ownsViewModel As Boolean = False)
        If vm Is Nothing Then Throw New ArgumentNullException(NameOf(vm))
        _vm = vm
        _ownsViewModel = ownsViewModel
        _session = New ImGuiEditorSession(vm)
        Title = If(ownsViewModel, "BradeZo", "BradeZo - UI Preview")
        Icon = System.Windows.Media.Imaging.BitmapFrame.Create(New Uri("pack://application:,,,/BradeZo;component/Resources/Branding/BradeZo.ico", UriKind.Absolute))
        Dim workArea = SystemParameters.WorkArea
        Width = Math.Min(1280.0, workArea.Width)
        Height = Math.Min(800.0, workArea.Height)
        MinWidth = Math.Min(900.0, Width)
        MinHeight = Math.Min(480.0, Height)
        WindowStartupLocation = If(ownsViewModel, WindowStartupLocation.CenterScreen, WindowStartupLocation.CenterOwner)
        Content = _host
        _host.SetEditor(_session, If(workspacePath, Path.Combine(
                Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
                "BradeZo", "editor-workspace.json")))
        AddHandler _host.InitializationFailed, AddressOf InitializationFailed
        ' Nothing renders until Loaded, so the host is already in the visual tree when the loop
        ' starts.
        AddHandler Loaded, AddressOf StartPreview
    End Sub

    Private Sub InitializationFailed(sender As Object, ex As Exception)
        ' This flag stops Frame from later overwriting the error in the preview with texture
        ' diagnostics.
        _initializationFailed = True
        _vm.StatusText = $"Editor could not initialize: {ex.Message}"
        _session.SetPreviewDiagnostic($"Editor could not initialize: {ex.Message}")
        Title = $"BradeZo - Editor unavailable: {ex.Message}"
    End Sub

    Private Sub StartPreview(sender As Object, e As RoutedEventArgs)
        ' Loaded can fire more than once, so this keeps a second loop and a second autosave
        ' handler from starting, and stops any start after close.
        If _closed OrElse _loop IsNot Nothing Then Return
        If _ownsViewModel Then
            _vm.AnnounceRecovery()
            AddHandler _autosaveTimer.Tick, AddressOf AutosaveTimer_Tick
            _autosaveTimer.Start()
        End If
        _loop = New RenderLoop()
        AddHandler _loop.FrameRender, AddressOf Frame
        _loop.Start()
    End Sub

    Private Sub AutosaveTimer_Tick(sender As Object, e As EventArgs)
        _vm.CaptureAutosave()
    End Sub

    Private Sub Frame(sender As Object, e As FrameEventArgs)
        If _closed OrElse WindowState = WindowState.Minimized Then Return
        Try
            Dim scene = _vm.Scene
            Dim posed = _session.HasMotion
            ' Pose time is pinned to 0 without motion, so a running animation clock alone never
            ' forces a re-upload.
            Dim poseTime = If(posed, _session.AnimationTime, 0.0F)
            If ReferenceEquals(scene, _lastScene) AndAlso scene.CurrentRevision = _revision AndAlso poseTime = _poseTime Then
                _host.Tick()
                If _sceneUploadValid AndAlso Not _initializationFailed Then _session.SetPreviewDiagnostic(_host.TextureDiagnostic)
                Return
            End If

            _poseTime = poseTime
            ' A different scene object cancels host input, so a drag begun in the old scene does
            ' not continue into the new one.
            If _lastScene IsNot Nothing AndAlso Not ReferenceEquals(scene, _lastScene) Then
                _host.CancelEditorInput()
            End If
            _lastScene = scene
            ' The key is recorded before compiling, so a scene that fails to compile is not
            ' retried every frame; the next attempt waits for a new revision, a new pose time or a
            ' new scene.
            _revision = scene.CurrentRevision
            _sceneUploadValid = False
            Try
                Dim snapshot = If(posed, _session.PosedSnapshot(), scene.GetSnapshot())
                Dim compiled = SceneCompiler.Compile(snapshot, Nothing)
                _host.UpdateScene(compiled, scene, _revision)
                _sceneUploadValid = True
            Catch ex As Exception
                ' The flag stays False here, so the stale message remains until a later upload
                ' succeeds.
                _host.InvalidateEditorScene()
                _session.SetPreviewDiagnostic($"Editor view is stale: {ex.Message}")
            End Try
            _host.Tick()
            If _sceneUploadValid AndAlso Not _initializationFailed Then _session.SetPreviewDiagnostic(_host.TextureDiagnostic)
        Catch ex As Exception
            _session.SetPreviewDiagnostic($"Editor view is stale: {ex.Message}")
        End Try
    End Sub

    ''' <summary>
    ''' Runs on deactivation and before closing, so no half-finished drag or edit outlives the
    ''' window's focus.
    ''' </summary>
    Public Sub CancelInteraction()
        _host.CancelEditorInput()
        _session.CancelEdit()
    End Sub

    Protected Overrides Sub OnDeactivated(e As EventArgs)
        MyBase.OnDeactivated(e)
        CancelInteraction()
    End Sub

    Protected Overrides Sub OnClosing(e As System.ComponentModel.CancelEventArgs)
        CancelInteraction()
        ' The workspace is saved even when the close is cancelled afterwards.
        _host.SaveEditorWorkspace()
        MyBase.OnClosing(e)
        ' Only an owning window consults the view model, and only when nothing has already
        ' cancelled the close; a False result keeps the window open.
        If Not e.Cancel AndAlso _ownsViewModel AndAlso Not _vm.TryCloseDocument() Then e.Cancel = True
    End Sub

    Protected Overrides Sub OnClosed(e As EventArgs)
        ' Set first, so a Frame or StartPreview that runs later returns at once.
        _closed = True
        If _loop IsNot Nothing Then
            _loop.Stop()
            RemoveHandler _loop.FrameRender, AddressOf Frame
            _loop = Nothing
        End If
        _autosaveTimer.Stop()
        RemoveHandler _autosaveTimer.Tick, AddressOf AutosaveTimer_Tick
        RemoveHandler _host.InitializationFailed, AddressOf InitializationFailed
        Try
            _host.Dispose()
        Finally
            _session.Dispose()
            If _ownsViewModel Then
                _vm.AcceptClose()
                _vm.Dispose()
            End If
            MyBase.OnClosed(e)
        End Try
    End Sub
End Class
End Namespace
