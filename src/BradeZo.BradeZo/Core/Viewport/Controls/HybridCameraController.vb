Imports System.Numerics
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Threading

Namespace Core.Viewport.Controls
''' <summary>
''' Hybrid camera controller that supports both orbit and CAD-style navigation.
''' Provides smooth, responsive camera control for the 3D viewport.
''' </summary>
Public Class HybridCameraController
    Implements IDisposable

    ' Camera state
    Private _position As New Vector3(0, 1.5F, -5)
    Private _target As New Vector3(0, 0, 0)
    Private _up As New Vector3(0, 1, 0)
    Private _fovDegrees As Single = 60.0F
    Private _distance As Single = 5.0F

    ' Interaction state
    Private _isOrbiting As Boolean
    Private _isPanning As Boolean
    Private _isZooming As Boolean
    Private _lastMousePosition As Point
    Private _orbitSensitivity As Double = 0.01
    Private _panSensitivity As Double = 0.001
    Private _zoomSensitivity As Double = 0.1

    ' Smoothing
    Private _smoothing As Double = 0.85
    Private _goalPosition As Vector3
    Private _goalTarget As Vector3
    Private _goalDistance As Single

    ' Animation timer for smooth transitions
    Private ReadOnly _animationTimer As DispatcherTimer

    ' UI references
    Private ReadOnly _parentControl As FrameworkElement

    ' Events
    Public Event CameraChanged As EventHandler(Of CameraChangedEventArgs)
    Public Event CameraAnimationCompleted As EventHandler

    ' Disposal tracking
    Private _disposed As Boolean = False

    ''' <summary>
    ''' Initializes a new instance of the HybridCameraController class.
    ''' </summary>
    ''' <param name="parentControl">The control to which mouse events are hooked.</param>
    Public Sub New(parentControl As FrameworkElement)
        If parentControl Is Nothing Then
            Throw New ArgumentNullException(NameOf(parentControl))
        End If

        _parentControl = parentControl
        ' Seed the goals with the live state so the first tick sees no gap and does not move the
        ' camera.
        _goalPosition = _position
        _goalTarget = _target
        _goalDistance = _distance

        ' Setup animation timer
        _animationTimer = New DispatcherTimer(DispatcherPriority.Render) With {
            .Interval = TimeSpan.FromMilliseconds(16) ' 60 FPS
        }
        AddHandler _animationTimer.Tick, AddressOf AnimationTimer_Tick

        ' Hook mouse events
        AddHandler _parentControl.MouseDown, AddressOf OnMouseDown
        AddHandler _parentControl.MouseMove, AddressOf OnMouseMove
        AddHandler _parentControl.MouseUp, AddressOf OnMouseUp
        AddHandler _parentControl.MouseWheel, AddressOf OnMouseWheel
        AddHandler _parentControl.LostMouseCapture, AddressOf OnLostMouseCapture

        ' The timer runs from construction until Dispose and ticks about every 16 ms even while
        ' the camera is idle.
        _animationTimer.Start()
    End Sub

    ''' <summary>
    ''' Gets camera position.
    ''' </summary>
    Public ReadOnly Property Position As Vector3
        Get
            Return _position
        End Get
    End Property

    ''' <summary>
    ''' Gets camera target.
    ''' </summary>
    Public ReadOnly Property Target As Vector3
        Get
            Return _target
        End Get
    End Property

    ''' <summary>
    ''' Gets camera up vector.
    ''' </summary>
    Public ReadOnly Property Up As Vector3
        Get
            Return _up
        End Get
    End Property

    ''' <summary>
    ''' Gets or sets field of view in degrees.
    ''' </summary>
    Public Property FieldOfView As Single
        Get
            Return _fovDegrees
        End Get
        Set(value As Single)
            ' Clamped to 1..179 degrees because the projection needs an angle strictly between 0
            ' and pi, and ZoomToFit divides by the tangent of half of it.
            _fovDegrees = Math.Max(1.0F, Math.Min(179.0F, value))
            RaiseCameraChanged()
        End Set
    End Property

    ''' <summary>
    ''' Gets camera distance from target.
    ''' </summary>
    Public ReadOnly Property Distance As Single
        Get
            Return _distance
        End Get
    End Property

    ''' <summary>
    ''' Gets or sets orbit sensitivity.
    ''' </summary>
    Public Property OrbitSensitivity As Double
        Get
            Return _orbitSensitivity
        End Get
        Set(value As Double)
            _orbitSensitivity = Math.Max(0.001, Math.Min(1.0, value))
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets pan sensitivity.
    ''' </summary>
    Public Property PanSensitivity As Double
        Get
            Return _panSensitivity
        End Get
        Set(value As Double)
            _panSensitivity = Math.Max(0.0001, Math.Min(0.1, value))
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets zoom sensitivity.
    ''' </summary>
    Public Property ZoomSensitivity As Double
        Get
            Return _zoomSensitivity
        End Get
        Set(value As Double)
            _zoomSensitivity = Math.Max(0.01, Math.Min(2.0, value))
        End Set
    End Property

    ''' <summary>
    ''' Sets the camera to a specific position and target.
    ''' </summary>
    Public Sub SetCamera(position As Vector3, target As Vector3, up As Vector3, Optional animate As Boolean = True)
        If animate Then
            _goalPosition = position
            _goalTarget = target
            ' The animated path ignores the up argument. Every tick rebuilds the up vector from
            ' world Y, so any up passed in lasts only until the next tick.
            _goalDistance = Vector3.Distance(position, target)
        Else
            _position = position
            _target = target
            ' A zero-length up vector would normalize to NaN.
            _up = Vector3.Normalize(up)
            _distance = Vector3.Distance(position, target)
            _goalPosition = position
            _goalTarget = target
            _goalDistance = _distance
            RaiseCameraChanged()
        End If
    End Sub

    ''' <summary>
    ''' Focuses camera on a specific point.
    ''' </summary>
    Public Sub LookAt(target As Vector3, Optional animate As Boolean = True)
        If animate Then
            ' Only the target eases. The position goal is unchanged, so the camera turns in place
            ' instead of keeping its distance.
            _goalTarget = target
        Else
            _target = target
            _goalTarget = target
            ' Keeps the current distance by sliding the camera along its old direction from the
            ' new target.
            UpdateCameraPosition()
            _goalPosition = _position
            RaiseCameraChanged()
        End If
    End Sub

    ''' <summary>
    ''' Resets camera to default position.
    ''' </summary>
    Public Sub Reset(Optional animate As Boolean = True)
        SetCamera(New Vector3(0, 1.5F, -5), New Vector3(0, 0, 0), New Vector3(0, 1, 0), animate)
    End Sub

    ''' <summary>
    ''' Automatically adjusts camera to fit a bounding box.
    ''' </summary>
    Public Sub ZoomToFit(boundingBox As Vector3, Optional animate As Boolean = True)
        ' Calculate appropriate distance based on bounding box size
        Dim size As Single = Math.Max(Math.Max(boundingBox.X, boundingBox.Y), boundingBox.Z)
        ' Uses the largest box component. Example: size 2 at 60 degrees gives 2 * 2 / tan(30
        ' degrees), about 6.93 units.
        Dim newDistance As Single = size * 2.0F / Math.Tan(_fovDegrees * Math.PI / 180.0 * 0.5)

        ' Update position while keeping direction
        Dim direction As Vector3 = Vector3.Normalize(_position - _target)
        Dim newPosition As Vector3 = _target + direction * newDistance

        SetCamera(newPosition, _target, _up, animate)
    End Sub

    ''' <summary>
    ''' Gets view matrix.
    ''' </summary>
    Public Function GetViewMatrix() As Matrix4x4
        Return Matrix4x4.CreateLookAt(_position, _target, _up)
    End Function

    ''' <summary>
    ''' Gets projection matrix.
    ''' </summary>
    Public Function GetProjectionMatrix(aspectRatio As Single, nearPlane As Single, farPlane As Single) As Matrix4x4
        ' Degrees are converted to radians. The library throws unless near and far are positive
        ' and near is less than far.
        Return Matrix4x4.CreatePerspectiveFieldOfView(
            _fovDegrees * Math.PI / 180.0F,
            aspectRatio,
            nearPlane,
            farPlane
        )
    End Function

    ' Mouse event handlers
    Private Sub OnMouseDown(sender As Object, e As MouseButtonEventArgs)
        _lastMousePosition = e.GetPosition(_parentControl)

        If e.RightButton = MouseButtonState.Pressed Then
            _isOrbiting = True
            _parentControl.CaptureMouse()
            _parentControl.Cursor = Cursors.SizeAll
        ElseIf e.MiddleButton = MouseButtonState.Pressed Then
            _isPanning = True
            _parentControl.CaptureMouse()
            _parentControl.Cursor = Cursors.SizeAll
        End If
    End Sub

    Private Sub OnMouseMove(sender As Object, e As MouseEventArgs)
        Dim currentPosition As Point = e.GetPosition(_parentControl)
        Dim delta As System.Windows.Vector = currentPosition - _lastMousePosition

        ' Checks the button as well as the flag, so a missed MouseUp cannot leave a drag running.
        If _isOrbiting AndAlso e.RightButton = MouseButtonState.Pressed Then
            OrbitCamera(delta)
        ElseIf _isPanning AndAlso e.MiddleButton = MouseButtonState.Pressed Then
            PanCamera(delta)
        End If

        _lastMousePosition = currentPosition
    End Sub

    Private Sub OnMouseUp(sender As Object, e As MouseButtonEventArgs)
        If _isOrbiting OrElse _isPanning Then
            _isOrbiting = False
            _isPanning = False
            _parentControl.ReleaseMouseCapture()
            _parentControl.Cursor = Cursors.Arrow
        End If
    End Sub

    Private Sub OnMouseWheel(sender As Object, e As MouseWheelEventArgs)
        ' Only the sign of Delta is used, so each wheel event is one step. With sensitivity 0.1
        ' and distance 5, wheel up gives 5.5 (farther) and wheel down gives 4.5.
        Dim zoomFactor As Double = If(e.Delta > 0, 1.0 + _zoomSensitivity, 1.0 - _zoomSensitivity)
        _goalDistance *= CSng(zoomFactor)
        ' The clamp keeps the distance positive so the direction in the tick stays defined.
        _goalDistance = Math.Max(0.1F, Math.Min(1000.0F, _goalDistance))
    End Sub

    ''' <summary>
    ''' Capture can be lost without a MouseUp, so both drag modes are cleared here. The capture is
    ''' already gone and needs no release.
    ''' </summary>
    Private Sub OnLostMouseCapture(sender As Object, e As MouseEventArgs)
        _isOrbiting = False
        _isPanning = False
        _parentControl.Cursor = Cursors.Arrow
    End Sub

    ' Camera manipulation methods
    Private Sub OrbitCamera(delta As System.Windows.Vector)
        ' Horizontal movement orbits around Y axis
        Dim angleY As Double = -delta.X * _orbitSensitivity

        ' Vertical movement orbits around X axis (right vector)
        Dim angleX As Double = -delta.Y * _orbitSensitivity

        ' Current direction from target to camera
        Dim direction As Vector3 = Vector3.Normalize(_goalPosition - _goalTarget)
        ' Works on the goals rather than the live values, so fast drags accumulate before the
        ' easing catches up.
        Dim currentDistance As Single = Vector3.Distance(_goalPosition, _goalTarget)

        ' Calculate spherical coordinates
        Dim theta As Double = Math.Atan2(direction.X, direction.Z)
        Dim phi As Double = Math.Asin(direction.Y)

        ' Apply rotation
        theta -= angleY
        phi -= angleX

        ' Clamp phi to prevent flipping
        phi = Math.Max(-Math.PI / 2 + 0.01, Math.Min(Math.PI / 2 - 0.01, phi))

        ' Recalculate direction
        direction = New Vector3(
            CSng(Math.Sin(theta) * Math.Cos(phi)),
            CSng(Math.Sin(phi)),
            CSng(Math.Cos(theta) * Math.Cos(phi))
        )

        ' Update position
        _goalPosition = _goalTarget + direction * currentDistance
    End Sub

    Private Sub PanCamera(delta As System.Windows.Vector)
        ' Calculate pan direction relative to camera orientation
        Dim forward As Vector3 = Vector3.Normalize(_goalTarget - _goalPosition)
        Dim right As Vector3 = Vector3.Normalize(Vector3.Cross(forward, _up))
        Dim up As Vector3 = Vector3.Cross(right, forward)

        ' Calculate pan distance based on camera distance
        Dim panFactor As Double = _distance * _panSensitivity

        ' Apply panning in view space
        Dim panOffset As Vector3 = right * CSng(delta.X * panFactor) + up * CSng(-delta.Y * panFactor)

        ' Move both camera position and target
        _goalPosition += panOffset
        _goalTarget += panOffset
    End Sub

    Private Sub UpdateCameraPosition()
        ' Maintain distance from target
        Dim direction As Vector3 = Vector3.Normalize(_position - _target)
        _position = _target + direction * _distance
    End Sub

    ' Animation timer tick
    Private Sub AnimationTimer_Tick(sender As Object, e As EventArgs)
        Dim changed As Boolean = False

        ' Smooth position
        If Vector3.DistanceSquared(_position, _goalPosition) > 0.001F Then
            ' Each tick closes 15% of the remaining gap, so about 28 ticks (roughly 0.45 s) leave
            ' 1%. Easing stops within about 0.032 units, since the threshold is on squared
            ' distance, without snapping.
            _position = Vector3.Lerp(_position, _goalPosition, CSng(1.0 - _smoothing))
            changed = True
        End If

        ' Smooth target
        If Vector3.DistanceSquared(_target, _goalTarget) > 0.001F Then
            _target = Vector3.Lerp(_target, _goalTarget, CSng(1.0 - _smoothing))
            changed = True
        End If

        ' Smooth distance
        If Math.Abs(_distance - _goalDistance) > 0.001F Then
            ' The eased distance drives pan speed. The visible zoom comes from re-placing the
            ' position goal at the goal distance, which the position easing then follows.
            _distance = MathHelper.Lerp(_distance, _goalDistance, CSng(1.0 - _smoothing))
            Dim direction As Vector3 = Vector3.Normalize(_goalPosition - _goalTarget)
            _goalPosition = _goalTarget + direction * _goalDistance
            changed = True
        End If

        ' Update up vector based on look direction
        Dim lookDirection As Vector3 = Vector3.Normalize(_target - _position)
        Dim screenRight As Vector3 = Vector3.Normalize(Vector3.Cross(New Vector3(0, 1, 0), lookDirection))
        ' Both inputs are unit and perpendicular, so the result is unit length.
        _up = Vector3.Cross(lookDirection, screenRight)

        If changed Then
            RaiseCameraChanged()
        End If
    End Sub

    Private Sub RaiseCameraChanged()
        ' Raised on the dispatcher thread from both the timer and the setters, and handlers run
        ' synchronously.
        RaiseEvent CameraChanged(Me, New CameraChangedEventArgs(_position, _target, _up, _fovDegrees))
    End Sub

#Region "IDisposable Support"
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Repeated calls do nothing.
        If Not _disposed Then
            If disposing Then
                ' Dispose managed resources
                _animationTimer?.Stop()
                RemoveHandler _animationTimer.Tick, AddressOf AnimationTimer_Tick

                ' Unhook mouse events
                If _parentControl IsNot Nothing Then
                    RemoveHandler _parentControl.MouseDown, AddressOf OnMouseDown
                    RemoveHandler _parentControl.MouseMove, AddressOf OnMouseMove
                    RemoveHandler _parentControl.MouseUp, AddressOf OnMouseUp
                    RemoveHandler _parentControl.MouseWheel, AddressOf OnMouseWheel
                    RemoveHandler _parentControl.LostMouseCapture, AddressOf OnLostMouseCapture
                End If
            End If

            _disposed = True
        End If
    End Sub

#End Region

End Class

''' <summary>
''' Event arguments for camera changes.
''' </summary>
Public Class CameraChangedEventArgs
    Inherits EventArgs

    Public ReadOnly Property Position As Vector3
    Public ReadOnly Property Target As Vector3
    Public ReadOnly Property Up As Vector3
    Public ReadOnly Property FieldOfView As Single

    Public Sub New(position As Vector3, target As Vector3, up As Vector3, fieldOfView As Single)
        Me.Position = position
        Me.Target = target
        Me.Up = up
        Me.FieldOfView = fieldOfView
    End Sub

End Class

''' <summary>
''' Simple math helper.
''' </summary>
Public Module MathHelper
    Public Function Lerp(a As Single, b As Single, t As Single) As Single
        ' t is not clamped. 0 returns a, 1 returns b, and values outside that range extrapolate.
        Return a + (b - a) * t
    End Function

End Module
End Namespace
