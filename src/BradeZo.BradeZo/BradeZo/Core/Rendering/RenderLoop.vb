' Drives per-frame work from WPF's CompositionTarget.Rendering. Start resets a Stopwatch and the
' counters, then subscribes OnRendering, and Stop unsubscribes and halts the clock. Each frame,
' OnRendering takes its delta from the stopwatch, updates an FPS average over roughly one second,
' and raises FrameRender with the delta, the seconds since Start and a frame index starting at 1.
' Start leaves FPS untouched, so it shows the previous run's value until a new second accumulates.
Imports BradeZo.BradeZo
Imports System.Diagnostics
Imports System.Windows.Media

Namespace Global.BradeZo.Core.Rendering
    Public Class FrameEventArgs
        Inherits EventArgs
        Public ReadOnly Property DeltaSeconds As Double
        Public ReadOnly Property TotalSeconds As Double
        Public ReadOnly Property FrameIndex As Long
        Public Sub New(dt As Double, total As Double, index As Long)
            DeltaSeconds = dt
            TotalSeconds = total
            FrameIndex = index
        End Sub
    End Class

    Public Class RenderLoop
        Private _isRunning As Boolean
        Private ReadOnly _sw As New Stopwatch()
        Private _lastTime As Double
        Private _frameIndex As Long
        Private _accumTime As Double
        Private _accumFrames As Integer
        Private _fps As Integer

        Public ReadOnly Property IsRunning As Boolean
            Get
                Return _isRunning
            End Get
        End Property

        Public ReadOnly Property FPS As Integer
            Get
                Return _fps
            End Get
        End Property

        Public Event FrameRender As EventHandler(Of FrameEventArgs)

        Public Sub Start()
            ' Returning early keeps a repeated Start from subscribing OnRendering twice, which
            ' would raise FrameRender twice per frame.
            If _isRunning Then Return
            _isRunning = True
            _sw.Restart()
            _lastTime = 0
            _accumTime = 0
            _accumFrames = 0
            _frameIndex = 0
            AddHandler CompositionTarget.Rendering, AddressOf OnRendering
        End Sub

        Public Sub [Stop]()
            If Not _isRunning Then Return
            _isRunning = False
            RemoveHandler CompositionTarget.Rendering, AddressOf OnRendering
            _sw.Stop()
        End Sub

        Private Sub OnRendering(sender As Object, e As EventArgs)
            If Not _isRunning Then Return
            Dim t = _sw.Elapsed.TotalSeconds
            Dim dt = Math.Max(0, t - _lastTime)
            _lastTime = t
            _frameIndex += 1

            ' FPS (averaged over roughly one second)
            _accumTime += dt
            _accumFrames += 1
            If _accumTime >= 1 Then
                ' For example, 61 frames in 1.02 s gives 59.8, which CInt rounds to 60, and then
                ' both counters restart.
                _fps = CInt(_accumFrames / _accumTime)
                _accumTime = 0
                _accumFrames = 0
            End If

            RaiseEvent FrameRender(Me, New FrameEventArgs(dt, t, _frameIndex))
        End Sub
    End Class
End Namespace
