Option Strict On

Imports BradeZo.BradeZo.Core.Viewport.Gizmos
Imports BradeZo.BradeZo.Core.Viewport.Camera

Imports System.Numerics
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Media3D
Imports HelixToolkit.Wpf
Imports BradeZo.BradeZo.Core.Rendering.D3D
Imports BradeZo.Core.Rendering

Namespace Core.Viewport.Controls

    ''' <summary>
    ''' Hybrid SDF Viewport Control combining D3D11 raymarched SDF rendering
    ''' with a WPF 3D (HelixToolkit) overlay.
    ''' 
    ''' - Camera input is handled by HybridCameraController
    ''' - A RenderLoop drives the GPU renderer every frame
    ''' - Gizmo axis dragging is handled by TransformInteractionController
    ''' 
    ''' Rendering Pipeline:
    ''' 1. D3D11 renders the SDF model - primary rendering engine
    ''' 2. HelixToolkit HelixViewport3D overlay sits above it
    ''' 3. WPF control handles input and passes it to both camera systems
    ''' </summary>
    Public Class SdfViewportControl
        Inherits System.Windows.Controls.UserControl
        Implements ICameraContext

        ' WPF 3D Overlay
        Private _helixViewport As HelixViewport3D
        Private _helixManipulator As CombinedManipulator
        Private _manipTransform As MatrixTransform3D
        Private _manipulatorAdded As Boolean
        Private _lastManipulatedMatrix As Matrix3D

        ' D3D11 Host for raymarched SDF rendering (primary engine)
        Private _d3dHost As D3D11Host

        ' Per-frame render loop
        Private _loop As RenderLoop

        ' Mapping from GPU primitive index to scene node id
        Private ReadOnly _gpuIndexToNodeId As New List(Of Guid)
        Private _nodeIdResolver As Func(Of Guid, BradeZo.Core.Scene.SceneGraph.SceneNode)

        ' Gizmo interaction target
        Private _selectedNode As BradeZo.Core.Scene.SceneGraph.SceneNode


        ' Gizmo axis interaction state
        Private _isGizmoDragging As Boolean = False
        Private _activeGizmoAxis As Integer = -1
        Private _gizmoAxisDirection As Vector3 = Vector3.UnitX
        Private _gizmoPlaneNormal As Vector3 = Vector3.UnitY
        Private _gizmoPlanePoint As Vector3
        Private _gizmoStartAxisValue As Single
        Private _gizmoStartNodePosition As Vector3
        Private _transformController As TransformInteractionController


        ' Viewport interaction state
        Private _isPanning As Boolean = False
        Private _isOrbiting As Boolean = False
        Private _lastPos As Point
        Private _cameraDistance As Double = 5.0
        Private _cameraYaw As Double
        Private _cameraPitch As Double
        Private _cameraTarget As Vector3 = Vector3.Zero

        ' Camera settings
        Public Property FovDegrees As Double = 60.0
        Public Property RayMaxSteps As Integer = 128

        ''' <summary>
        ''' True while the raymarch camera is overridden by this control.
        ''' </summary>
        Private _camOverride As Boolean
        Public ReadOnly Property IsRaymarchCameraOverridden As Boolean
            Get
                Return _camOverride
            End Get
        End Property

        ''' <summary>
        ''' True while the user is actively dragging a transform gizmo axis.
        ''' </summary>
        Public ReadOnly Property IsTransformDragging As Boolean
            Get
                Return _isGizmoDragging
            End Get
        End Property

        ' Camera state pushed to the D3D renderer each frame.
        Private _camPos As Vector3 = New Vector3(0, 1.5F, -5)
        Private _camTarget As Vector3 = Vector3.Zero
        Private _camUp As Vector3 = New Vector3(0, 1, 0)

        ' Hybrid camera controller - unified WPF/D3D11 input handling
        Private _hybridCamera As HybridCameraController

        ' ---- Device driving ----------------------------------------
        ' Hover gizmo picks (separate from drag updates) are throttled ~30 Hz to avoid flooding GPU readback.
        ' Press / release / drag input on the gizmo bypasses this throttle.
        Private ReadOnly _hoverPickClock As Stopwatch = Stopwatch.StartNew()
        ''' <summary>
        ''' Starting 1000 ms in the past means the first hover pick is never throttled: 0 - (-1000)
        ''' = 1000, which is at least 33.
        ''' </summary>
        Private _lastHoverPickMs As Long = -1000
        ''' <summary>
        ''' 33 ms allows about 30 hover picks per second, since 1000 / 33 ≈ 30.
        ''' </summary>
        Private Const HoverPickIntervalMs As Long = 33

        Public Event ViewportPickHit(hitPos As Vector3, hitNormal As Vector3, success As Boolean)

        ''' <summary>
        ''' Fired when the user clicks a specific primitive in the viewport.
        ''' Carries the GPU flat-buffer index (zero-based).
        ''' </summary>
        Public Event ViewportPrimitivePicked(primitiveIndex As Integer)

        ''' <summary>
        ''' Fired when a transform edit starts.
        ''' </summary>
        Public Event TransformEditStarted()

        ''' <summary>
        ''' Fired when a transform edit completes.
        ''' </summary>
        ''' <param name="canceled">True when the drag was canceled.</param>
        Public Event TransformEditCompleted(canceled As Boolean)

        ''' <summary>
        ''' Fired whenever the user drags the gizmo to change the selected node's local transform.
        ''' </summary>
        Public Event NodeTransformChanged As EventHandler(Of BradeZo.Core.Scene.SceneGraph.SceneNode)
        ''' <summary>
        ''' Set while this control writes the Helix camera so that the CameraChanged it raises is
        ''' not pushed back into the hybrid camera, which would loop between the two.
        ''' </summary>
        Private _isUpdatingCamera As Boolean = False
        Private _parentWorldResolver As Func(Of BradeZo.Core.Scene.SceneGraph.SceneNode, Matrix4x4)

        Public Event TransformDiagnostic(message As String)

        Public Sub New()
            Focusable = True
            InitializeUI()
            SetupEventHandlers()
            ' Runs after InitializeUI so that a CameraChanged raised by the first SetCamera finds
            ' _helixViewport and _d3dHost already built.
            SetupHybridCamera()
            _transformController = New TransformInteractionController(Me)
        End Sub

        Private Sub InitializeUI()
            ' Root container for hybrid rendering
            Dim root As New Grid With {.Background = Brushes.Transparent}

            ' D3D11 Host for raymarched SDF rendering (primary engine)
            _d3dHost = New D3D11Host()
            AddHandler _d3dHost.InitializationFailed, Sub(s, ex)
                                                          ' Logging handled in D3D11Host
                                                      End Sub

            _helixViewport = New HelixViewport3D With {
                .Background = Brushes.Transparent,
                .IsHitTestVisible = True,
                .ShowCoordinateSystem = False,
                .ShowViewCube = False,
                .ShowCameraInfo = False,
                .ShowTriangleCountInfo = False,
                .ShowFrameRate = False,
                .Focusable = True
            }

            Dim camPos As New Point3D(0, 1.5, -5)
            Dim lookDir As New Vector3D(-camPos.X, -camPos.Y, -camPos.Z)
            _helixViewport.Camera = New PerspectiveCamera(camPos, lookDir, New Vector3D(0, 1, 0), 60)

            AddHandler _helixViewport.CameraChanged, AddressOf OnHelixCameraChanged

            ' Intercept clicks so gizmo handles win over HelixToolkit's own manipulator.
            AddHandler _helixViewport.PreviewMouseDown, AddressOf OnHelixPreviewMouseDown

            Dim modelVisual As New ModelVisual3D()
            Dim modelGroup As New Model3DGroup()

            ' Add proper lighting to prevent black model
            modelGroup.Children.Add(New AmbientLight(System.Windows.Media.Color.FromRgb(64, 64, 64)))
            modelGroup.Children.Add(New DirectionalLight(System.Windows.Media.Color.FromRgb(192, 192, 192), New Vector3D(-1, -1, -1)))

            modelVisual.Content = modelGroup
            _helixViewport.Children.Add(modelVisual)

            ' The HelixToolkit CombinedManipulator is created here but not added to the viewport.
            _manipTransform = New MatrixTransform3D(Matrix3D.Identity)
            _helixManipulator = New CombinedManipulator() With {
                .CanTranslateX = True, .CanTranslateY = True, .CanTranslateZ = True,
                .CanRotateX = True, .CanRotateY = True, .CanRotateZ = True,
                .Diameter = 0.6,
                .TargetTransform = _manipTransform,
                .Transform = _manipTransform
            }
            ' While this is False, the per-frame manipulator polling in OnFrame does nothing.
            _manipulatorAdded = False

            ' Add layers in correct Z-order
            root.Children.Add(_d3dHost)   ' D3D base layer (Z-index 0)
            root.Children.Add(_helixViewport)   ' WPF 3D overlay

            ' Set Z-order for proper blending
            Panel.SetZIndex(_d3dHost, 0)
            ' The overlay's background is transparent, so the D3D layer shows through, and its
            ' higher ZIndex keeps it on top and first in hit testing.
            Panel.SetZIndex(_helixViewport, 5)

            Content = root
        End Sub

        Private Sub SetupEventHandlers()
            AddHandler Loaded, AddressOf OnControlLoaded
            AddHandler Unloaded, AddressOf OnControlUnloaded

            AddHandler MouseMove, AddressOf OnViewportMouseMove
            AddHandler MouseUp, AddressOf OnViewportMouseUp
            AddHandler MouseWheel, AddressOf OnViewportMouseWheel
            AddHandler MouseDoubleClick, AddressOf OnViewportMouseDoubleClick
            AddHandler PreviewKeyDown, AddressOf OnTransformKeyDown
            AddHandler LostMouseCapture, AddressOf OnTransformCaptureLost
        End Sub

        Private Sub SetupHybridCamera()
            Try
                ' Create hybrid camera controller bound to this control
                _hybridCamera = New HybridCameraController(Me)
                AddHandler _hybridCamera.CameraChanged, AddressOf OnHybridCameraChanged

                ' Set initial camera position
                _hybridCamera.SetCamera(New Vector3(0, 1.5F, -5), Vector3.Zero, New Vector3(0, 1, 0), False)
            Catch
                ' On failure, leave the hybrid camera unset; it is retried on Loaded
                _hybridCamera = Nothing
            End Try
        End Sub

        Private Sub OnControlLoaded(sender As Object, e As RoutedEventArgs)
            ' Reinitialize hybrid camera if needed
            If _hybridCamera Is Nothing Then
                SetupHybridCamera()
            End If

            ' Start the render loop
            If _loop Is Nothing Then
                _loop = New RenderLoop()
                AddHandler _loop.FrameRender, AddressOf OnFrame
                _loop.Start()
            End If
        End Sub

        Private Sub OnControlUnloaded(sender As Object, e As RoutedEventArgs)
            ' Stop and release the render loop to prevent background calls to a dead control
            If _loop IsNot Nothing Then
                _loop.Stop()
                ' Detach the handler so the stopped loop keeps no reference to this control.
                RemoveHandler _loop.FrameRender, AddressOf OnFrame
                _loop = Nothing
            End If

            ' Unsubscribe from hybrid camera changes and dispose
            If _hybridCamera IsNot Nothing Then
                RemoveHandler _hybridCamera.CameraChanged, AddressOf OnHybridCameraChanged
                _hybridCamera.Dispose()
                _hybridCamera = Nothing
            End If

            ' If a gizmo drag was in progress, end it as canceled.
            If _isGizmoDragging Then FinishTransformEdit(True)
        End Sub

        ''' <summary>
        ''' Primary per-frame driver: pulls camera state into the renderer, then re-renders.
        ''' </summary>
        Private Sub OnFrame(sender As Object, e As FrameEventArgs)
            ' Push the current camera to the GPU renderer first.
            DriveGpuRenderer()

            ' Update the gizmo constants
            If _d3dHost IsNot Nothing Then
                ' Recomputed every frame so the gizmo follows the node while it is dragged.
                ' Outside a drag, _activeGizmoAxis holds the hovered axis, which the renderer
                ' receives here.
                If _selectedNode IsNot Nothing Then
                    ' Current node world position
                    Dim worldPos = GetWorldGizmoPosition()
                    Dim activeAxis As Integer = If(_activeGizmoAxis >= 0, _activeGizmoAxis, -1)
                    Dim modeVal As Integer = 0
                    If _transformController IsNot Nothing Then
                        modeVal = CInt(_transformController.GizmoMode)
                    End If
                    ' SetSelectedNode sends these same arguments. Keep the two calls in step, or
                    ' the gizmo will change its look between selection and the next frame.
                    _d3dHost.UpdateGizmoConstants(worldPos, 1.2F, 0.05F, activeAxis, 1, modeVal)
                Else
                    _d3dHost.UpdateGizmoConstants(Vector3.Zero, 0.0F, 0.0F, -1, 0, 0)
                End If
            End If

            ' Tick runs after the camera and gizmo constants are set, so the frame it draws uses
            ' both.
            _d3dHost?.Tick()

            ' ---- Apply HelixToolkit manipulator changes to the selected node ----
            ' Polled every frame; the matrix comparison is cheap.
            If _helixManipulator IsNot Nothing AndAlso _manipulatorAdded AndAlso _selectedNode IsNot Nothing Then
                Dim currentMatHelix = _manipTransform.Matrix
                ' Keeping the last matrix raises NodeTransformChanged once per change, not once
                ' per frame.
                If Not currentMatHelix.Equals(_lastManipulatedMatrix) Then
                    _lastManipulatedMatrix = currentMatHelix
                    Dim m = currentMatHelix
                    Dim scale As Vector3
                    Dim rot As System.Numerics.Quaternion
                    Dim pos As Vector3
                    ' WPF Matrix3D and System.Numerics Matrix4x4 both use row vectors with
                    ' translation in the fourth row, so OffsetX/Y/Z map straight onto M41..M43.
                    ' Decompose returns False for matrices it cannot split, such as sheared ones.
                    ' The node then keeps its transform, but the event below is still raised.
                    If Matrix4x4.Decompose(New Matrix4x4(
                       CSng(m.M11), CSng(m.M12), CSng(m.M13), CSng(m.M14),
                       CSng(m.M21), CSng(m.M22), CSng(m.M23), CSng(m.M24),
                       CSng(m.M31), CSng(m.M32), CSng(m.M33), CSng(m.M34),
                       CSng(m.OffsetX), CSng(m.OffsetY), CSng(m.OffsetZ), CSng(m.M44)),
                         scale, rot, pos) Then
                        _selectedNode.Transform.Position = pos
                        _selectedNode.Transform.Scale = scale
                        _selectedNode.Transform.SetOrientation(rot)
                    End If
                    RaiseEvent NodeTransformChanged(Me, _selectedNode)
                End If
            End If
        End Sub

        Private Sub OnHybridCameraChanged(sender As Object, e As CameraChangedEventArgs)
            ' Update internal state
            _camPos = e.Position
            _camTarget = e.Target
            _camUp = e.Up
            FovDegrees = e.FieldOfView

            ' Sync WPF 3D viewport camera if it exists
            If _helixViewport IsNot Nothing Then
                _isUpdatingCamera = True
                Dim wpfCamera = TryCast(_helixViewport.Camera, PerspectiveCamera)
                If wpfCamera Is Nothing Then
                    wpfCamera = New PerspectiveCamera()
                    _helixViewport.Camera = wpfCamera
                End If

                wpfCamera.Position = New Point3D(_camPos.X, _camPos.Y, _camPos.Z)
                ' LookDirection is left unnormalized, so its length is the distance to the target,
                ' and OnHelixCameraChanged gets back the same target as Position + LookDirection.
                wpfCamera.LookDirection = New Vector3D(_camTarget.X - _camPos.X, _camTarget.Y - _camPos.Y, _camTarget.Z - _camPos.Z)
                wpfCamera.UpDirection = New Vector3D(_camUp.X, _camUp.Y, _camUp.Z)
                wpfCamera.FieldOfView = FovDegrees
                _isUpdatingCamera = False
            End If

            ' Pushes at once instead of waiting for the next frame, so the GPU image and the
            ' overlay do not lag each other.
            DriveGpuRenderer()
        End Sub

        Private Sub OnHelixCameraChanged(sender As Object, e As RoutedEventArgs)
            ' Get the current WPF 3D camera properties
            If Not _isUpdatingCamera Then
                Dim cam = TryCast(_helixViewport?.Camera, PerspectiveCamera)
                If cam IsNot Nothing Then
                    ' Pull values to our internal hybrid state
                    Dim pos As New Vector3(CSng(cam.Position.X), CSng(cam.Position.Y), CSng(cam.Position.Z))
                    Dim look As Vector3D = cam.LookDirection
                    ' Target = Position + LookDirection
                    Dim target As New Vector3(CSng(cam.Position.X + look.X), CSng(cam.Position.Y + look.Y), CSng(cam.Position.Z + look.Z))
                    Dim up As New Vector3(CSng(cam.UpDirection.X), CSng(cam.UpDirection.Y), CSng(cam.UpDirection.Z))

                    ' Push into the hybrid camera if available
                    If _hybridCamera IsNot Nothing Then
                        _hybridCamera.SetCamera(pos, target, up, False)
                    End If

                    DriveGpuRenderer()
                End If
            End If
        End Sub

        Private Sub DriveGpuRenderer()
            If _d3dHost IsNot Nothing Then
                _d3dHost.UpdateCamera(_camPos, _camTarget, _camUp, CSng(FovDegrees), RayMaxSteps)
            End If
        End Sub

        Public Sub GetCameraBasis(ByRef forward As Vector3, ByRef right As Vector3, ByRef up As Vector3) Implements ICameraContext.GetCameraBasis
            ' Needs _camTarget to differ from _camPos and _camUp not to be parallel to the view
            ' direction. Otherwise a cross product or difference is zero and Normalize gives NaN
            ' components.
            forward = Vector3.Normalize(_camTarget - _camPos)
            up = Vector3.Normalize(_camUp)
            right = Vector3.Normalize(Vector3.Cross(forward, up))
            ' Recomputing up from right and forward makes the basis orthonormal even when _camUp
            ' is not perpendicular to forward.
            up = Vector3.Cross(right, forward)
        End Sub

        Public Function GetCameraPosition() As Vector3 Implements ICameraContext.GetCameraPosition
            Return _camPos
        End Function

        Public Function GetFovDegrees() As Single Implements ICameraContext.GetFovDegrees
            Return CSng(FovDegrees)
        End Function

        Public Function GetViewportWidth() As Single Implements ICameraContext.GetViewportWidth
            Return CSng(ActualWidth)
        End Function

        Public Function GetViewportHeight() As Single Implements ICameraContext.GetViewportHeight
            Return CSng(ActualHeight)
        End Function

        ''' <summary>
        ''' Called only from OnHelixPreviewMouseDown, so it runs in the tunnelling phase before
        ''' HelixToolkit's own mouse handlers. Setting e.Handled keeps the click from reaching them.
        ''' </summary>
        Private Sub OnViewportMouseDown(sender As Object, e As MouseButtonEventArgs)
            If e.ChangedButton <> MouseButton.Left Then Exit Sub
            Dim pos = e.GetPosition(Me)

            If _d3dHost Is Nothing Then Exit Sub

            ' ---- Step 1: Gizmo axis picking --------------------------------------------
            ' If it hits an axis, start the transform edit - the gizmo consumes the click.
            Dim gizmoAxis = _d3dHost.PickGizmoAxisAt(CInt(pos.X), CInt(pos.Y))
            ' An axis hit with no selected node falls through to primitive picking.
            If gizmoAxis >= 0 AndAlso _selectedNode IsNot Nothing Then
                ' Started is raised before BeginDrag. If BeginDrag throws, FinishTransformEdit
                ' raises Completed(True), so the pair stays balanced.
                RaiseEvent TransformEditStarted()
                _activeGizmoAxis = gizmoAxis
                _transformController.ActiveAxis = gizmoAxis
                ' Must be True before any FinishTransformEdit call below, because that method does
                ' nothing unless a drag is active.
                _isGizmoDragging = True

                Try
                    _transformController.BeginDrag(_selectedNode, pos, GetSelectedParentWorld())
                Catch ex As Exception
                    FinishTransformEdit(True)
                    RaiseEvent TransformDiagnostic("Cannot start transform: " & ex.Message)
                    e.Handled = True
                    Exit Sub
                End Try

                ' Grab focus so the Escape key works mid-drag.
                Focus()
                ' CaptureMouse() ensures our MouseMove/MouseUp get delivered even when the
                ' cursor leaves the control bounds mid-drag.
                If Not CaptureMouse() Then
                    FinishTransformEdit(True)
                    Exit Sub
                End If
                e.Handled = True
                Exit Sub
            End If

            ' ---- Step 2: Object picking (GPU readback) ---------------------------------
            ' Read the primitive id at the click pixel and, on a hit, report the primitive
            ' index via ViewportPrimitivePicked. Empty space (index < 0) does nothing and does
            ' not consume the event.
            Dim selectedPrimitive = _d3dHost.PickPrimitiveIdAt(CInt(pos.X), CInt(pos.Y))
            ' Misses are left unhandled, so HelixToolkit still gets clicks on empty space.
            If selectedPrimitive >= 0 Then
                RaiseEvent ViewportPrimitivePicked(selectedPrimitive)
                e.Handled = True
            End If
        End Sub

        Private Sub OnViewportMouseMove(sender As Object, e As MouseEventArgs)
            Dim pos = e.GetPosition(Me)

            ' Drag updates bypass the hover throttle, and every move is applied.
            If _isGizmoDragging Then
                If _transformController.UpdateDrag(pos) Then
                    RaiseEvent NodeTransformChanged(Me, _selectedNode)
                ElseIf _transformController.LastDiagnostic IsNot Nothing Then
                    RaiseEvent TransformDiagnostic(_transformController.LastDiagnostic)
                End If
                ' Returning here stops hover picking from overwriting the axis being dragged.
                Exit Sub
            End If

            ' Hover path - throttled to cap GPU readback rate
            Dim nowMs = _hoverPickClock.ElapsedMilliseconds
            ' No hover picks are made without a selected node, because the gizmo is hidden then.
            If _d3dHost Is Nothing OrElse _selectedNode Is Nothing OrElse
               (nowMs - _lastHoverPickMs) < HoverPickIntervalMs Then Return
            _lastHoverPickMs = nowMs

            ' Update the hovered gizmo axis
            ' Set to -1 when the cursor is over no axis, which clears the highlight.
            _activeGizmoAxis = _d3dHost.PickGizmoAxisAt(CInt(pos.X), CInt(pos.Y))
        End Sub

        Private Sub OnViewportMouseUp(sender As Object, e As MouseButtonEventArgs)
            If _isGizmoDragging AndAlso e.ChangedButton = MouseButton.Left Then
                FinishTransformEdit(False)
            End If
        End Sub

        Private Sub FinishTransformEdit(canceled As Boolean)
            If Not _isGizmoDragging Then Exit Sub
            ' Cleared first because ReleaseMouseCapture raises LostMouseCapture.
            ' OnTransformCaptureLost then sees no drag and does not finish a second time, so
            ' Completed is raised once.
            _isGizmoDragging = False
            _transformController.EndDrag()
            ReleaseMouseCapture()
            _activeGizmoAxis = -1
            RaiseEvent TransformEditCompleted(canceled)
        End Sub

        Public Sub CancelTransformEdit()
            FinishTransformEdit(True)
        End Sub

        Private Sub OnTransformKeyDown(sender As Object, e As KeyEventArgs)
            If e.Key = Key.Escape AndAlso _isGizmoDragging Then
                FinishTransformEdit(True)
                e.Handled = True
            End If
        End Sub

        Private Sub OnTransformCaptureLost(sender As Object, e As MouseEventArgs)
            ' If a drag was in progress and capture is lost (e.g. window deactivated), cancel.
            If _isGizmoDragging AndAlso Not IsMouseCaptured Then
                FinishTransformEdit(True)
            End If
        End Sub

        Private Sub OnViewportMouseWheel(sender As Object, e As MouseWheelEventArgs)
        End Sub

        Private Sub OnViewportMouseDoubleClick(sender As Object, e As MouseButtonEventArgs)
        End Sub

        ''' <summary>
        ''' Intercepts clicks that would otherwise be consumed by HelixToolkit,
        ''' ensuring gizmo dragging takes priority.
        ''' </summary>
        Private Sub OnHelixPreviewMouseDown(sender As Object, e As MouseButtonEventArgs)
            ' Only left clicks are routed. Other buttons go to HelixToolkit unchanged.
            If e.ChangedButton = MouseButton.Left Then OnViewportMouseDown(sender, e)
        End Sub

        Public Sub SetGizmoMode(mode As TransformGizmo.GizmoMode)
            If _transformController IsNot Nothing Then
                _transformController.GizmoMode = mode
            End If
        End Sub

        Public Sub SetRaymarchQuality(maxSteps As Integer, epsilon As Single)
            ' Clamped to 64..4096, so 10 becomes 64 and 5000 becomes 4096. Setting RayMaxSteps
            ' directly skips this clamp.
            RayMaxSteps = Math.Max(64, Math.Min(4096, maxSteps))
            _d3dHost?.SetRaymarchQuality(RayMaxSteps, epsilon)
        End Sub

        Public Sub ResetCamera(Optional animate As Boolean = True)
            _hybridCamera?.Reset(animate)
        End Sub

        ''' <summary>Sets the visually selected node and immediately syncs the D3D gizmo constants.</summary>
        Public Sub SetSelectedNode(node As BradeZo.Core.Scene.SceneGraph.SceneNode)
            ' If the selected node changes while an axis drag is active, force-cancel the drag
            ' to prevent applying transform delta to the wrong node.
            If _isGizmoDragging AndAlso Not Object.ReferenceEquals(node, _selectedNode) Then
                FinishTransformEdit(True)
            End If
            _selectedNode = node
            _activeGizmoAxis = -1

            If _d3dHost IsNot Nothing Then
                If _selectedNode IsNot Nothing Then
                    Dim worldPos = GetWorldGizmoPosition()
                    ' _activeGizmoAxis was reset just above, so this always passes -1.
                    Dim activeAxis As Integer = If(_activeGizmoAxis >= 0, _activeGizmoAxis, -1)
                    Dim modeVal As Integer = 0
                    If _transformController IsNot Nothing Then
                        modeVal = CInt(_transformController.GizmoMode)
                    End If
                    _d3dHost.UpdateGizmoConstants(worldPos, 1.2F, 0.05F, activeAxis, 1, modeVal)
                Else
                    _d3dHost.UpdateGizmoConstants(Vector3.Zero, 0.0F, 0.0F, -1, 0, 0)
                End If
            End If
        End Sub

        Public Sub RenderRaymarchPreview(sdf As BradeZo.Core.SDF.ISdf)
            _d3dHost?.UpdateScene(sdf, Nothing, Guid.Empty)
        End Sub

        ' ---- Runtime feature methods -------------------------------------------

        ''' <summary>
        ''' Maps GPU flat primitive indices to scene nodes, in list order.
        ''' Call this every time the renderer is updated with a new node list so that
        ''' ViewportPrimitivePicked can be resolved to a scene node.
        ''' </summary>
        Public Sub SetGpuIndexMapping(map As List(Of BradeZo.Core.Scene.SceneGraph.SceneNode))
            ' A map of Nothing clears the mapping. The list replaces the old mapping, and its
            ' order sets the indices.
            SetGpuIndexMappingIds(If(map IsNot Nothing, map.Select(Function(n) n.NodeId), Nothing))
        End Sub

        ''' <summary>
        ''' Sets the GPU index mapping directly from node IDs, bypassing SceneNode.
        ''' </summary>
        Public Sub SetGpuIndexMappingIds(ids As IEnumerable(Of Guid))
            ' Cleared before the new ids are read. Select is lazy, so an exception while
            ' enumerating ids leaves the mapping partly filled.
            _gpuIndexToNodeId.Clear()
            If ids IsNot Nothing Then
                _gpuIndexToNodeId.AddRange(ids)
            End If
        End Sub

        Public Sub SetNodeIdResolver(resolver As Func(Of Guid, BradeZo.Core.Scene.SceneGraph.SceneNode))
            _nodeIdResolver = resolver
        End Sub

        Public Sub SetParentWorldResolver(resolver As Func(Of BradeZo.Core.Scene.SceneGraph.SceneNode, Matrix4x4))
            _parentWorldResolver = resolver
        End Sub

        Private Function GetSelectedParentWorld() As Matrix4x4
            ' Without a resolver, the node is treated as a root and its local transform is its
            ' world transform.
            If _parentWorldResolver IsNot Nothing Then Return _parentWorldResolver(_selectedNode)
            Return Matrix4x4.Identity
        End Function

        Private Function GetWorldGizmoPosition() As Vector3
            ' System.Numerics uses row vectors, so local * parentWorld applies the node's own
            ' transform first and then its parent's.
            Return Vector3.Transform(_selectedNode.Transform.Pivot, _selectedNode.Transform.ToMatrix() * GetSelectedParentWorld())
        End Function

        Public Sub ToggleTestOverlay()
        End Sub

        Public Sub SetGridEnabled(enabled As Boolean)
        End Sub

        ''' <summary>
        ''' Set the camera orbit target to a specific position with optional animation.
        ''' </summary>
        Public Sub SetCameraTarget(target As Vector3, animate As Boolean)
            _hybridCamera?.LookAt(target, animate)
        End Sub

        ''' <summary>
        ''' Zoom the camera to fit the given bounds.
        ''' </summary>
        Public Sub ZoomToFit(bounds As Vector3, animate As Boolean)
            _hybridCamera?.ZoomToFit(bounds, animate)
        End Sub

        ''' <summary>
        ''' Retrieves the SceneNode associated with a specific flat primitive index.
        ''' Use this to connect ViewportPrimitivePicked signals back to the scene graph.
        ''' </summary>
        Public Function GetNodeForPrimitiveIndex(index As Integer) As BradeZo.Core.Scene.SceneGraph.SceneNode
            ' Returns Nothing when the index is out of range or no resolver is set. The resolver
            ' may also return Nothing for a stale id.
            If index >= 0 AndAlso index < _gpuIndexToNodeId.Count Then
                Dim nodeId = _gpuIndexToNodeId(index)
                If _nodeIdResolver IsNot Nothing Then
                    Return _nodeIdResolver(nodeId)
                End If
            End If
            Return Nothing
        End Function

    End Class

End Namespace
