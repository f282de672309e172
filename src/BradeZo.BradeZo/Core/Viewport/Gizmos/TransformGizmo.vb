' Draws a set of screen-space handles (arrows, rings or boxes) on a WPF Canvas at the screen
' location of a projected 3D point, and turns mouse drags on those shapes into events that propose
' a new position. The host supplies camera matrices and viewport size through UpdateGizmo. That
' call, and each change to Mode, Position or Scale, clears every shape this class added and
' rebuilds them from the stored values. Each clickable shape carries its axis in Tag, so a click
' can be resolved by WPF hit testing. A drag runs HandleMouseDown, then HandleMouseMove
' repeatedly, then HandleMouseUp, raising Start, Update and End through GizmoInteraction.
Imports System.ComponentModel
Imports System.Numerics
Imports System.Runtime.InteropServices
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Shapes

Namespace Core.Viewport.Gizmos
''' <summary>
''' Only the center point is projected from 3D. Arrow, ring and box directions are fixed on screen
''' and do not turn with the camera.
''' </summary>
Public Class TransformGizmo
    Implements IDisposable

    Public Enum GizmoMode
        None
        Translate
        Rotate
        Scale
    End Enum

    Public Enum GizmoAxis
        None
        X
        Y
        Z
        XY
        XZ
        YZ
        XYZ
    End Enum

    Private ReadOnly _canvas As Canvas
    ''' <summary>
    ''' Holds exactly the shapes this class put on the canvas, so clearing removes them and leaves
    ''' the canvas's other children alone.
    ''' </summary>
    Private _gizmoElements As New List(Of FrameworkElement)()
    Private _mode As GizmoMode = GizmoMode.Translate
    Private _enabled As Boolean = True
    Private _position As Vector3 = Vector3.Zero
    Private _scale As Single = 1.0F
    ''' <summary>
    ''' Is not None only between a mouse down that hit a tagged shape and the following mouse up.
    ''' HandleMouseMove ignores input while it is None.
    ''' </summary>
    Private _activeAxis As GizmoAxis = GizmoAxis.None

    ' Camera matrices for projection
    Private _viewMatrix As Matrix4x4
    Private _projectionMatrix As Matrix4x4
    ''' <summary>
    ''' Stays zero until the first UpdateGizmo. UpdateGizmoDisplay draws nothing while either
    ''' dimension is zero or negative, so property changes made before then show nothing.
    ''' </summary>
    Private _viewportWidth As Single
    Private _viewportHeight As Single

    ' Professional color scheme
    Private ReadOnly _xAxisBrush As New SolidColorBrush(Colors.Red)
    Private ReadOnly _yAxisBrush As New SolidColorBrush(Colors.Green)
    Private ReadOnly _zAxisBrush As New SolidColorBrush(Colors.Blue)
    Private ReadOnly _selectedBrush As New SolidColorBrush(Colors.Yellow)
    Private ReadOnly _centerBrush As New SolidColorBrush(Colors.White)

    ''' <summary>
    ''' Handlers run synchronously inside the mouse handlers. Start and End carry the current
    ''' Position, while Update carries the proposed one.
    ''' </summary>
    Public Event GizmoInteraction As EventHandler(Of GizmoInteractionEventArgs)

    ''' <summary>
    ''' The canvas receives every drawn shape, so a null one is rejected here instead of failing on
    ''' the first draw.
    ''' </summary>
    Public Sub New(canvas As Canvas)
        If canvas Is Nothing Then Throw New ArgumentNullException(NameOf(canvas))
        _canvas = canvas
    End Sub

    Public Property Mode As GizmoMode
        Get
            Return _mode
        End Get
        Set(value As GizmoMode)
            _mode = value
            ' Redraws with the last stored matrices, which stay as they are until the next
            ' UpdateGizmo.
            UpdateGizmoDisplay()
        End Set
    End Property

    Public Property Enabled As Boolean
        Get
            Return _enabled
        End Get
        Set(value As Boolean)
            _enabled = value
            ' Re-enabling does not redraw; shapes come back on the next UpdateGizmo or property
            ' change.
            If Not _enabled Then
                ClearGizmo()
            End If
        End Set
    End Property

    Public Property Position As Vector3
        Get
            Return _position
        End Get
        Set(value As Vector3)
            _position = value
            ' Setting this rebuilds every shape, so the host can assign the Update position here
            ' to make the gizmo follow the drag.
            UpdateGizmoDisplay()
        End Set
    End Property

    Public Property Scale As Single
        Get
            Return _scale
        End Get
        Set(value As Single)
            ' Clamped so the gizmo cannot collapse; for example, 0 or any negative value becomes
            ' 0.1.
            _scale = Math.Max(0.1F, value)
            UpdateGizmoDisplay()
        End Set
    End Property

    Public Sub UpdateGizmo(viewMatrix As Matrix4x4, projectionMatrix As Matrix4x4, viewportWidth As Single, viewportHeight As Single)
        ' While disabled, the new matrices are discarded rather than stored, so a property change
        ' after re-enabling draws with the older ones until UpdateGizmo runs again.
        If Not _enabled Then Return

        _viewMatrix = viewMatrix
        _projectionMatrix = projectionMatrix
        _viewportWidth = viewportWidth
        _viewportHeight = viewportHeight

        UpdateGizmoDisplay()
    End Sub

    Public Sub ClearGizmo()
        For Each element In _gizmoElements
            ' Only tracked elements are removed, so calling this when nothing is drawn is
            ' harmless.
            _canvas.Children.Remove(element)
        Next
        _gizmoElements.Clear()
    End Sub

    ''' <summary>
    ''' Handle mouse down for gizmo interaction
    ''' </summary>
    Public Function HandleMouseDown(screenPoint As Point) As Boolean
        If Not _enabled Then Return False

        ' Later-added shapes sit on top, so a click over the center handle resolves to XYZ before
        ' any ring or arrow beneath it.
        Dim hitAxis = HitTestGizmo(screenPoint)
        If hitAxis <> GizmoAxis.None Then
            _activeAxis = hitAxis
            RaiseEvent GizmoInteraction(Me, New GizmoInteractionEventArgs(GizmoInteractionEventArgs.InteractionType.Start, _activeAxis, _position))
            ' True tells the caller that a drag began and that the click landed on the gizmo.
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Handle mouse move for gizmo interaction
    ''' </summary>
    Public Sub HandleMouseMove(screenPoint As Point, deltaX As Double, deltaY As Double)
        ' Mode is not consulted here. A drag on a rotate ring or a scale box produces the same
        ' axis-constrained translation delta as a drag on an arrow.
        If _activeAxis = GizmoAxis.None Then Return

        ' Calculate world-space movement
        Dim worldDelta = CalculateWorldDelta(deltaX, deltaY)
        ' The delta is added to the stored Position, not to the last proposed position. Each
        ' Update is therefore offset from Position by the current move only, unless the host
        ' writes the result back.
        Dim newPosition = _position + worldDelta

        RaiseEvent GizmoInteraction(Me, New GizmoInteractionEventArgs(GizmoInteractionEventArgs.InteractionType.Update, _activeAxis, newPosition))
    End Sub

    ''' <summary>
    ''' Handle mouse up to end gizmo interaction
    ''' </summary>
    Public Sub HandleMouseUp()
        If _activeAxis <> GizmoAxis.None Then
            ' End reports the stored Position, not the last proposed one.
            RaiseEvent GizmoInteraction(Me, New GizmoInteractionEventArgs(GizmoInteractionEventArgs.InteractionType.End, _activeAxis, _position))
            ' Reset so that moves after release are ignored until the next hit.
            _activeAxis = GizmoAxis.None
        End If
    End Sub

    Private Sub UpdateGizmoDisplay()
        ' Clearing happens before the early returns, so an off-screen or behind-camera position
        ' leaves no stale shapes behind.
        ClearGizmo()

        If Not _enabled OrElse _viewportWidth <= 0 OrElse _viewportHeight <= 0 Then Return

        ' Project 3D position to screen space
        Dim screenPos = ProjectToScreen(_position)
        ' A point on or behind the camera plane, or more than 100 px outside the viewport, hides
        ' the gizmo for this frame.
        If Not IsValidScreenPoint(screenPos) Then Return

        ' Calculate adaptive sizing based on camera distance
        Dim cameraDistance = GetCameraDistance()
        ' For example, a camera 15 units away gives 1.5. With Scale set to 2, the translate arrows
        ' become 60 × 3 = 180 px.
        Dim gizmoSize = CalculateAdaptiveSize(cameraDistance) * _scale

        ' Mode None matches no case, so the gizmo stays cleared and nothing is drawn.
        Select Case _mode
            Case GizmoMode.Translate
                RenderTranslateGizmo(screenPos, gizmoSize)
            Case GizmoMode.Rotate
                RenderRotateGizmo(screenPos, gizmoSize)
            Case GizmoMode.Scale
                RenderScaleGizmo(screenPos, gizmoSize)
        End Select
    End Sub

    ''' <summary>
    ''' Render professional translate gizmo with arrows and center handle
    ''' </summary>
    Private Sub RenderTranslateGizmo(center As Point, size As Double)
        Const baseAxisLength = 60.0 ' Much larger, more visible
        Const baseArrowWidth = 8.0  ' Much thicker arrows
        Const centerHandleSize = 10.0

        ' Scale with distance but keep reasonable
        Dim axisLength = baseAxisLength * size
        ' At size 1 the arrows are 60 px long with a 4 px stroke. Size runs from 0.5 to 3 times
        ' Scale, so lengths run from 30 to 180 px times Scale.
        Dim arrowWidth = baseArrowWidth * size
        Dim centerSize = centerHandleSize * size

        ' X-axis arrow (Red) - Right
        RenderArrow(center, New Point(center.X + axisLength, center.Y), arrowWidth, _xAxisBrush, GizmoAxis.X)

        ' Y-axis arrow (Green) - Up
        RenderArrow(center, New Point(center.X, center.Y - axisLength), arrowWidth, _yAxisBrush, GizmoAxis.Y)

        ' Z-axis arrow (Blue) - Diagonal for 3D effect
        RenderArrow(center, New Point(center.X - axisLength * 0.7, center.Y + axisLength * 0.7), arrowWidth, _zAxisBrush, GizmoAxis.Z)

        ' Center handle for universal movement
        RenderCenterHandle(center, centerSize, _centerBrush)
    End Sub

    ''' <summary>
    ''' Render professional rotation gizmo with circles
    ''' </summary>
    Private Sub RenderRotateGizmo(center As Point, size As Double)
        Const baseRadius = 40.0 ' Larger, more visible circles
        Const baseThickness = 3.0 ' Thicker rings
        Const centerSize = 8.0

        ' At size 1 the radii are 40, 32 and 24 px, so each axis gets its own ring band.
        Dim radius = baseRadius * size
        ' The ring thickness stays at 3 px at every size, unlike the radii.
        Dim thickness = baseThickness
        Dim handleSize = centerSize * size

        ' X-axis rotation circle (Red)
        RenderCircle(center, radius, thickness, _xAxisBrush, GizmoAxis.X)

        ' Y-axis rotation circle (Green)
        RenderCircle(center, radius * 0.8, thickness, _yAxisBrush, GizmoAxis.Y)

        ' Z-axis rotation circle (Blue)
        RenderCircle(center, radius * 0.6, thickness, _zAxisBrush, GizmoAxis.Z)

        ' Center handle for universal rotation
        RenderCenterHandle(center, handleSize, _centerBrush)
    End Sub

    ''' <summary>
    ''' Render professional scale gizmo with handles
    ''' </summary>
    Private Sub RenderScaleGizmo(center As Point, size As Double)
        Const baseAxisLength = 50.0 ' Larger, more visible
        Const baseHandleSize = 12.0 ' Much larger handles
        Const centerSize = 10.0

        Dim axisLength = baseAxisLength * size
        Dim handleSize = baseHandleSize * size
        Dim centerHandleSize = centerSize * size

        ' X-axis scale handle (Red)
        RenderScaleLine(center, New Point(center.X + axisLength, center.Y), _xAxisBrush)
        ' The box is centered on the end of the line. The line itself carries no Tag.
        RenderScaleHandle(New Point(center.X + axisLength, center.Y), handleSize, _xAxisBrush, GizmoAxis.X)

        ' Y-axis scale handle (Green)
        RenderScaleLine(center, New Point(center.X, center.Y - axisLength), _yAxisBrush)
        RenderScaleHandle(New Point(center.X, center.Y - axisLength), handleSize, _yAxisBrush, GizmoAxis.Y)

        ' Z-axis scale handle (Blue)
        RenderScaleLine(center, New Point(center.X - axisLength * 0.7, center.Y + axisLength * 0.7), _zAxisBrush)
        RenderScaleHandle(New Point(center.X - axisLength * 0.7, center.Y + axisLength * 0.7), handleSize, _zAxisBrush, GizmoAxis.Z)

        ' Center handle for uniform scaling
        RenderCenterHandle(center, centerHandleSize, _centerBrush)
    End Sub

    ''' <summary>
    ''' The shaft stroke is half of width. The head is a filled triangle whose tip sits exactly at
    ''' endPoint.
    ''' </summary>
    Private Sub RenderArrow(startPoint As Point, endPoint As Point, width As Double, brush As Brush, axis As GizmoAxis)
        ' Draw arrow line
        Dim line As New Line() With {
            .X1 = startPoint.X,
            .Y1 = startPoint.Y,
            .X2 = endPoint.X,
            .Y2 = endPoint.Y,
            .Stroke = brush,
            .StrokeThickness = width * 0.5,
            .Tag = axis
        }
        AddGizmoElement(line)

        ' Draw arrowhead
        Dim arrowSize = width * 1.5
        Dim arrowhead As New Polygon() With {
            .Fill = brush,
            .Tag = axis
        }

        ' Calculate arrowhead points
        Dim direction = New System.Windows.Vector(endPoint.X - startPoint.X, endPoint.Y - startPoint.Y)
        ' Normalize would give NaN for a zero-length axis. Translate axes are at least 3 px
        ' because size is at least 0.05.
        direction.Normalize()
        ' Rotating the unit direction by 90° gives the direction of the base. With width 8, the
        ' triangle is 12 px deep and 12 px across its base, centered on the shaft.
        Dim perpendicular As New System.Windows.Vector(-direction.Y, direction.X)

        arrowhead.Points.Add(endPoint)
        arrowhead.Points.Add(New Point(endPoint.X - direction.X * arrowSize - perpendicular.X * arrowSize * 0.5,
                                      endPoint.Y - direction.Y * arrowSize - perpendicular.Y * arrowSize * 0.5))
        arrowhead.Points.Add(New Point(endPoint.X - direction.X * arrowSize + perpendicular.X * arrowSize * 0.5,
                                      endPoint.Y - direction.Y * arrowSize + perpendicular.Y * arrowSize * 0.5))

        AddGizmoElement(arrowhead)
    End Sub

    Private Sub RenderCircle(center As Point, radius As Double, thickness As Double, brush As Brush, axis As GizmoAxis)
        ' With Fill Nothing the interior is left out of WPF hit testing. A click inside a ring
        ' therefore reaches the smaller rings or the center handle instead of the outer ring.
        Dim ring As New Ellipse() With {
            .Width = radius * 2,
            .Height = radius * 2,
            .Stroke = brush,
            .StrokeThickness = thickness,
            .Fill = Nothing,
            .Tag = axis
        }

        ' Canvas positions an element by its top-left corner, so the center is shifted by the
        ' radius.
        Canvas.SetLeft(ring, center.X - radius)
        Canvas.SetTop(ring, center.Y - radius)

        AddGizmoElement(ring)
    End Sub

    Private Sub RenderScaleLine(startPoint As Point, endPoint As Point, brush As Brush)
        Dim line As New Line() With {
            .X1 = startPoint.X,
            .Y1 = startPoint.Y,
            .X2 = endPoint.X,
            .Y2 = endPoint.Y,
            .Stroke = brush,
            .StrokeThickness = 2,
            .IsHitTestVisible = False
        }

        AddGizmoElement(line)
    End Sub

    Private Sub RenderScaleHandle(center As Point, size As Double, brush As Brush, axis As GizmoAxis)
        Dim handle As New Rectangle() With {
            .Width = size,
            .Height = size,
            .Fill = brush,
            .Stroke = Brushes.Black,
            .StrokeThickness = 1,
            .Tag = axis
        }

        Canvas.SetLeft(handle, center.X - size * 0.5)
        Canvas.SetTop(handle, center.Y - size * 0.5)

        AddGizmoElement(handle)
    End Sub

    Private Sub RenderCenterHandle(center As Point, size As Double, brush As Brush)
        ' Tagged XYZ, which CalculateWorldDelta maps to a zero delta, so dragging the center
        ' raises Updates with an unchanged position.
        Dim handle As New Ellipse() With {
            .Width = size,
            .Height = size,
            .Fill = brush,
            .Stroke = Brushes.Black,
            .StrokeThickness = 1,
            .Tag = GizmoAxis.XYZ
        }

        Canvas.SetLeft(handle, center.X - size * 0.5)
        Canvas.SetTop(handle, center.Y - size * 0.5)

        AddGizmoElement(handle)
    End Sub

    Private Sub AddGizmoElement(element As FrameworkElement)
        ' This overrides any False set earlier, so scale lines also become hit-testable. Because
        ' they carry no Tag, a hit on them resolves to None.
        element.IsHitTestVisible = True ' Allow hit testing for interaction
        _canvas.Children.Add(element)
        _gizmoElements.Add(element)
    End Sub

    Private Function HitTestGizmo(screenPoint As Point) As GizmoAxis
        ' Use WPF hit testing to find which gizmo element was clicked
        Dim hitElement = TryCast(_canvas.InputHitTest(screenPoint), FrameworkElement)
        If hitElement IsNot Nothing AndAlso hitElement.Tag IsNot Nothing Then
            Return CType(hitElement.Tag, GizmoAxis)
        End If
        Return GizmoAxis.None
    End Function

    Private Function CalculateWorldDelta(deltaX As Double, deltaY As Double) As Vector3
        ' Simple axis-constrained movement
        Dim sensitivity = GetCameraDistance() * 0.001F

        Select Case _activeAxis
            Case GizmoAxis.X
                Return New Vector3(CSng(deltaX * sensitivity), 0, 0)
            Case GizmoAxis.Y
                ' Screen Y grows downward, so it is negated; dragging up gives positive world Y.
                Return New Vector3(0, CSng(-deltaY * sensitivity), 0)
            Case GizmoAxis.Z
                ' Z reuses the vertical drag without negation, so dragging down increases Z.
                Return New Vector3(0, 0, CSng(deltaY * sensitivity))
            Case Else
                ' XYZ and the plane axes fall here and yield no movement.
                Return Vector3.Zero
        End Select
    End Function

    Private Function ProjectToScreen(worldPoint As Vector3) As Point
        ' Transform world point to clip space
        Dim viewPoint = Vector3.Transform(worldPoint, _viewMatrix)
        ' Vector3.Transform applies the view matrix to a point with w = 1, keeping its
        ' translation. The result is then extended back to four components for the projection.
        Dim clipPoint = Vector4.Transform(New Vector4(viewPoint, 1.0F), _projectionMatrix)

        ' Perspective divide
        If clipPoint.W < 0.0001F Then Return New Point(Double.NaN, Double.NaN)

        ' Dividing by W maps the visible range to -1..1 on each axis.
        Dim ndcX = clipPoint.X / clipPoint.W
        Dim ndcY = clipPoint.Y / clipPoint.W

        ' Convert to screen coordinates
        Dim screenX = (ndcX + 1.0F) * 0.5F * _viewportWidth
        ' NDC Y points up while screen Y points down, hence 1 - ndcY. NDC (0, 0) lands at the
        ' viewport center, and NDC (1, 1) lands at the top-right corner.
        Dim screenY = (1.0F - ndcY) * 0.5F * _viewportHeight

        Return New Point(CDbl(screenX), CDbl(screenY))
    End Function

    Private Function IsValidScreenPoint(point As Point) As Boolean
        Return Not Double.IsNaN(point.X) AndAlso Not Double.IsNaN(point.Y) AndAlso
               point.X >= -100 AndAlso point.X <= _viewportWidth + 100 AndAlso
               point.Y >= -100 AndAlso point.Y <= _viewportHeight + 100
    End Function

    Private Function GetCameraDistance() As Single
        ' Extract camera position from view matrix
        Dim invView As Matrix4x4
        If Matrix4x4.Invert(_viewMatrix, invView) Then
            ' Under the row-vector convention of System.Numerics, the fourth row of the inverse
            ' view matrix holds the camera's world position.
            Dim cameraPos = New Vector3(invView.M41, invView.M42, invView.M43)
            Return Vector3.Distance(cameraPos, _position)
        End If
        ' Used when the view matrix cannot be inverted, including the all-zero default matrix held
        ' before the first UpdateGizmo.
        Return 5.0F ' Default fallback
    End Function

    Private Function CalculateAdaptiveSize(cameraDistance As Single) As Double
        ' Adaptive sizing clamped to a visible range at all zoom levels
        Const MinSize = 0.5
        Const MaxSize = 3.0
        ' For example, a distance of 4 gives 0.4, which is raised to 0.5; a distance of 50 gives
        ' 5, which is capped at 3.
        Return Math.Max(MinSize, Math.Min(MaxSize, cameraDistance / 10.0))
    End Function

    Private _disposed As Boolean = False

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' The flag makes repeat calls do nothing. With disposing False, the canvas is left untouched.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not _disposed Then
            If disposing Then
                ' Only shapes are removed; event subscribers and the canvas reference remain.
                ClearGizmo()
            End If
            _disposed = True
        End If
    End Sub
End Class

''' <summary>
''' Immutable payload for GizmoInteraction. Axis is the axis hit at mouse down and stays the same
''' for every event in one drag.
''' </summary>
Public Class GizmoInteractionEventArgs
    Inherits EventArgs

    Public Enum InteractionType
        Start
        [Update]
        [End]
    End Enum

    Public ReadOnly Property Type As InteractionType
    Public ReadOnly Property Axis As TransformGizmo.GizmoAxis
    Public ReadOnly Property Position As Vector3

    Public Sub New(type As InteractionType, axis As TransformGizmo.GizmoAxis, position As Vector3)
        Me.Type = type
        Me.Axis = axis
        Me.Position = position
    End Sub
End Class
End Namespace
