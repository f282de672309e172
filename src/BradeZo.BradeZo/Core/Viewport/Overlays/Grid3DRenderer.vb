Imports System.Numerics
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Shapes

Namespace Core.Viewport.Overlays
''' <summary>
''' Draws the Y=0 ground grid as projected 2D lines on a shared canvas, rebuilt on every UpdateGrid.
''' </summary>
Public Class Grid3DRenderer
    Implements IDisposable

    Private ReadOnly _canvas As Canvas
    Private _gridLines As New List(Of Line)()
    Private _gridSize As Single = 20.0F
    Private _majorSpacing As Single = 1.0F
    Private _minorSpacing As Single = 0.25F
    Private _enabled As Boolean = True

    Private ReadOnly _majorLineBrush As SolidColorBrush
    Private ReadOnly _minorLineBrush As SolidColorBrush
    Private ReadOnly _axisBrush As SolidColorBrush

    Private _viewMatrix As Matrix4x4
    Private _projectionMatrix As Matrix4x4
    Private _viewportWidth As Single
    Private _viewportHeight As Single

    Public Sub New(canvas As Canvas)
        If canvas Is Nothing Then Throw New ArgumentNullException(NameOf(canvas))
        _canvas = canvas

        _majorLineBrush = New SolidColorBrush(Color.FromArgb(CByte(80), CByte(255), CByte(255), CByte(255)))
        _minorLineBrush = New SolidColorBrush(Color.FromArgb(CByte(40), CByte(255), CByte(255), CByte(255)))
        _axisBrush = New SolidColorBrush(Color.FromArgb(CByte(120), CByte(100), CByte(150), CByte(255)))
    End Sub

    ''' <summary>
    ''' Size and spacing setters do not redraw. Changes show on the next UpdateGrid.
    ''' </summary>
    Public Property GridSize As Single
        Get
            Return _gridSize
        End Get
        Set(value As Single)
            _gridSize = Math.Max(1.0F, value)
        End Set
    End Property

    Public Property MajorSpacing As Single
        Get
            Return _majorSpacing
        End Get
        Set(value As Single)
            _majorSpacing = Math.Max(0.1F, value)
        End Set
    End Property

    Public Property MinorSpacing As Single
        Get
            Return _minorSpacing
        End Get
        Set(value As Single)
            _minorSpacing = Math.Max(0.01F, value)
        End Set
    End Property

    Public Property Enabled As Boolean
        Get
            Return _enabled
        End Get
        Set(value As Boolean)
            _enabled = value
            If Not _enabled Then ClearGrid()
        End Set
    End Property

    ''' <summary>
    ''' Update grid rendering with current camera matrices
    ''' </summary>
    Public Sub UpdateGrid(viewMatrix As Matrix4x4, projectionMatrix As Matrix4x4, viewportWidth As Single, viewportHeight As Single)
        ' While disabled the matrices are not stored, so the first call after re-enabling is what
        ' brings the projection up to date.
        If Not _enabled Then Return

        _viewMatrix = viewMatrix
        _projectionMatrix = projectionMatrix
        _viewportWidth = viewportWidth
        _viewportHeight = viewportHeight

        RenderGrid()
    End Sub

    ''' <summary>
    ''' Clear all grid lines from canvas
    ''' </summary>
    Public Sub ClearGrid()
        For Each line In _gridLines
            _canvas.Children.Remove(line)
        Next
        _gridLines.Clear()
    End Sub

    ''' <summary>
    ''' Render professional Blender-style infinite ground grid
    ''' </summary>
    Private Sub RenderGrid()
        ClearGrid()

        ' Before the first UpdateGrid the viewport size is zero, so nothing is drawn.
        If _viewportWidth <= 0 OrElse _viewportHeight <= 0 Then Return

        ' Calculate adaptive grid spacing based on camera distance
        Dim cameraDistance = GetCameraDistance()
        Dim adaptiveSpacing = CalculateAdaptiveSpacing(cameraDistance)

        ' Render infinite ground grid (Y=0 plane)
        ' This matches Blender's default infinite horizontal grid
        RenderGridPlane(Vector3.UnitY, 0.0F, adaptiveSpacing)
    End Sub

    ''' <summary>
    ''' Render a grid plane at the given offset along the normal
    ''' For horizontal grid (ground plane), use RenderGridPlane(Vector3.UnitY, 0.0F, spacing)
    ''' </summary>
    Private Sub RenderGridPlane(normal As Vector3, offset As Single, spacing As Single)
        ' Only a Y normal is handled, and any other normal draws nothing. Lines span −halfSize to
        ' +halfSize. With size 20 and spacing 0.25 that is 81 lines each way, 162 in all, while
        ' spacing 1 gives 21 each way.
        Dim halfSize = _gridSize * 0.5F

        ' For horizontal ground grid (normal = Y)
        If Math.Abs(normal.Y - 1.0F) < 0.001F Then
            Dim gridStart = CSng(Math.Ceiling(-halfSize / spacing)) * spacing
            ' Render lines parallel to X-axis (running along Z)
            For z = gridStart To halfSize Step spacing
                ' The counter is a Single stepped by spacing, so the 0.001 tolerances absorb
                ' rounding when testing for the origin and for multiples of MajorSpacing.
                Dim worldStart = New Vector3(-halfSize, offset, z)
                Dim worldEnd = New Vector3(halfSize, offset, z)

                ' Color: special treatment for center line (world origin)
                Dim lineBrush = If(Math.Abs(z) < 0.001F, _axisBrush,
                                  If(Math.Abs(z Mod _majorSpacing) < 0.001F, _majorLineBrush, _minorLineBrush))

                RenderLine(worldStart, worldEnd, lineBrush)
            Next

            ' Render lines parallel to Z-axis (running along X)
            For x = gridStart To halfSize Step spacing
                Dim worldStart = New Vector3(x, offset, -halfSize)
                Dim worldEnd = New Vector3(x, offset, halfSize)

                ' Color: special treatment for center line (world origin)
                Dim lineBrush = If(Math.Abs(x) < 0.001F, _axisBrush,
                                  If(Math.Abs(x Mod _majorSpacing) < 0.001F, _majorLineBrush, _minorLineBrush))

                RenderLine(worldStart, worldEnd, lineBrush)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Project world-space line to screen and render
    ''' </summary>
    Private Sub RenderLine(worldStart As Vector3, worldEnd As Vector3, brush As Brush)
        Dim screenStart = ProjectToScreen(worldStart)
        Dim screenEnd = ProjectToScreen(worldEnd)

        ' Lines are not clipped. A line is skipped whole if either end lands outside the 100 px
        ' margin or on or behind the camera plane.
        If IsValidScreenPoint(screenStart) AndAlso IsValidScreenPoint(screenEnd) Then
            Dim line As New Line() With {
                .X1 = screenStart.X,
                .Y1 = screenStart.Y,
                .X2 = screenEnd.X,
                .Y2 = screenEnd.Y,
                .Stroke = brush,
                .StrokeThickness = 2,
                .IsHitTestVisible = False
            }

            _canvas.Children.Add(line)
            _gridLines.Add(line)
        End If
    End Sub

    ''' <summary>
    ''' Project world point to screen space using current camera matrices
    ''' </summary>
    Private Function ProjectToScreen(worldPoint As Vector3) As Point
        ' Transform world point to clip space
        Dim viewPoint = Vector3.Transform(worldPoint, _viewMatrix)
        Dim clipPoint = Vector4.Transform(New Vector4(viewPoint, 1.0F), _projectionMatrix)

        ' Perspective divide
        If clipPoint.W < 0.0001F Then Return New Point(Double.NaN, Double.NaN)

        Dim ndcX = clipPoint.X / clipPoint.W
        Dim ndcY = clipPoint.Y / clipPoint.W

        ' Convert NDC to screen coordinates
        Dim screenX = (ndcX + 1.0F) * 0.5F * _viewportWidth
        ' Screen Y grows downward, so NDC Y is flipped.
        Dim screenY = (1.0F - ndcY) * 0.5F * _viewportHeight

        Return New Point(CDbl(screenX), CDbl(screenY))
    End Function

    ''' <summary>
    ''' Check if screen point is within reasonable bounds for rendering
    ''' </summary>
    Private Function IsValidScreenPoint(point As Point) As Boolean
        Return Not Double.IsNaN(point.X) AndAlso Not Double.IsNaN(point.Y) AndAlso
               point.X >= -100 AndAlso point.X <= _viewportWidth + 100 AndAlso
               point.Y >= -100 AndAlso point.Y <= _viewportHeight + 100
    End Function

    ''' <summary>
    ''' Estimate camera distance from view matrix for adaptive grid spacing
    ''' </summary>
    Private Function GetCameraDistance() As Single
        ' Extract camera position from inverse view matrix
        Dim invView As Matrix4x4
        If Matrix4x4.Invert(_viewMatrix, invView) Then
            Dim cameraPos = New Vector3(invView.M41, invView.M42, invView.M43)
            ' Distance is measured to the world origin, so spacing depends on how far the camera
            ' sits from the origin.
            Return cameraPos.Length()
        End If
        Return 5.0F ' Default fallback
    End Function

    ''' <summary>
    ''' Calculate adaptive grid spacing based on camera distance
    ''' </summary>
    Private Function CalculateAdaptiveSpacing(cameraDistance As Single) As Single
        ' With the defaults this gives 0.25 under 3 units, 0.5 under 10 units, and 1 beyond that.
        ' The 0.5 step is half of MajorSpacing, so every second line is major.
        If cameraDistance < 3.0F Then
            Return _minorSpacing  ' High zoom: show fine detail
        ElseIf cameraDistance < 10.0F Then
            Return _majorSpacing * 0.5F  ' Medium zoom: medium spacing
        Else
            Return _majorSpacing  ' Low zoom: only major grid
        End If
    End Function

    Private _disposed As Boolean = False

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not _disposed Then
            If disposing Then
                ' Removes only this renderer's lines. The canvas belongs to the caller.
                ClearGrid()
            End If
            _disposed = True
        End If
    End Sub
End Class
End Namespace
