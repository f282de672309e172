' Turns directional key presses into one undoable move of the selected scene node. The first
' accepted press opens an edit gesture and records the node's starting position and the inverse of
' its parent's world matrix. Each press adds to per-axis tick counters, and the position is
' rebuilt from the start, so rounding never accumulates. Releasing the last held key commits the
' gesture and any failure cancels it. A scene or selection change while keys are held interrupts
' the gesture, and further presses are refused until every held key is released.
Imports System.Numerics
Imports BradeZo.BradeZo.Core.Scene.SceneGraph

Namespace ViewModels

    Public NotInheritable Class KeyboardNudgeController
        Private ReadOnly _gesture As New EditGestureSession()
        Private ReadOnly _pressed As New HashSet(Of NudgeDirection)
        Private _scene As SceneViewModel
        Private _target As SceneNode
        Private _start As Vector3
        Private _parentInverse As Matrix4x4
        ''' <summary>
        ''' Tick totals since the gesture began; 100 ticks equal one unit. Example: Right, Right,
        ''' then precision Left gives 10 + 10 - 1 = 19 ticks, or 0.19.
        ''' </summary>
        Private _xTicks As Long, _yTicks As Long, _zTicks As Long
        ''' <summary>
        ''' Set only by Interrupt and reset only by Clear, which runs after the last release or on
        ''' Cancel.
        ''' </summary>
        Private _interrupted As Boolean

        Public ReadOnly Property LastDiagnostic As String

        Public ReadOnly Property IsActive As Boolean
            Get
                Return _gesture.IsCurrent
            End Get
        End Property

        Public ReadOnly Property HasPressedKeys As Boolean
            Get
                Return _pressed.Count > 0
            End Get
        End Property

        Public Function Press(scene As SceneViewModel,
                              direction As NudgeDirection,
                              Optional precision As Boolean = False,
                              Optional isRepeat As Boolean = False) As Boolean

            If Not [Enum].IsDefined(direction) Then
                Throw New ArgumentOutOfRangeException(NameOf(direction))
            End If
            _LastDiagnostic = Nothing
            If _interrupted Then
                Return False
            End If
            ' A repeat is accepted only for a key already held, so auto-repeat left over after a
            ' cancel cannot start a new gesture.
            If isRepeat AndAlso Not _pressed.Contains(direction) Then
                Return False
            End If

            ' While keys are held, the scene and the selected node must be the same objects as at
            ' the start. Otherwise the gesture is cancelled, but held keys stay recorded so their
            ' releases still arrive.
            If HasPressedKeys Then
                If Not IsActive OrElse
                   Not Object.ReferenceEquals(scene, _scene) OrElse
                   Not Object.ReferenceEquals(scene?.SelectedNode, _target) Then
                    Interrupt()
                    Return False
                End If
            End If
            If scene Is Nothing OrElse
               scene.SelectedNode Is Nothing OrElse
               scene.IsRoot(scene.SelectedNode) Then
                Return False
            End If

            Try
                If Not IsActive Then

                    Dim target = scene.SelectedNode
                    scene.GetWorldMatrix(target)
                    Dim parent = scene.GetParentWorldMatrix(target)
                    Dim inverse As Matrix4x4
                    If Not SceneCompiler.MatrixFinite(parent) OrElse
                       Not Matrix4x4.Invert(parent, inverse) OrElse
                       Not SceneCompiler.MatrixFinite(inverse) Then
                        Throw New InvalidOperationException(
                       "The parent transform must be finite and invertible.")
                    End If
                    If Not Finite(target.Transform.Position) Then
                        Throw New InvalidOperationException(
                       "The starting position must be finite.")
                    End If
                    ' Begin is refused while another edit is open. In that case no field has been
                    ' changed yet.
                    If Not _gesture.Begin(scene) Then
                        _LastDiagnostic = "Finish the active edit before nudging the selection."
                        Return False
                    End If
                    _scene = scene
                    _target = target
                    _start = target.Transform.Position
                    _parentInverse = inverse
                    _xTicks = 0
                    _yTicks = 0
                    _zTicks = 0

                End If

                Dim step10mm = If(precision, 1L, 10L)
                Select Case direction
                    Case NudgeDirection.Left : _xTicks -= step10mm
                    Case NudgeDirection.Right : _xTicks += step10mm
                    Case NudgeDirection.Up : _yTicks += step10mm
                    Case NudgeDirection.Down : _yTicks -= step10mm
                    Case NudgeDirection.Forward : _zTicks += step10mm
                    Case NudgeDirection.Backward : _zTicks -= step10mm
                End Select
                Dim local = New Vector3(CSng(_xTicks / 100.0), CSng(_yTicks / 100.0), CSng(_zTicks / 100.0))
                ' TransformNormal drops the translation and applies the inverse parent matrix, so
                ' the offset is along world axes in the parent's local space.
                Dim position = _start + Vector3.TransformNormal(local, _parentInverse)
                If Not Finite(position) Then
                    Throw New InvalidOperationException(
               "The nudge would produce a nonfinite position.")
                End If
                ' A key is recorded only after the new position has passed the finite check.
                _pressed.Add(direction)
                _target.Transform.Position = position
                Return True
            Catch ex As Exception
                ' Any failure, including a thrown diagnostic above, cancels the gesture and clears
                ' all held-key state.
                _LastDiagnostic = "Cannot nudge selection: " & ex.Message
                Cancel()
                Return False
            End Try

        End Function

        Public Function Release(direction As NudgeDirection) As Boolean
            ' A release for a key that is not held is ignored and returns False.
            If Not _pressed.Remove(direction) Then Return False
            ' While other keys are still held, the gesture stays open.
            If _pressed.Count > 0 Then Return True
            Try
                ' After an interruption the gesture was already cancelled, so nothing is
                ' committed. Finally resets state even if Commit throws.
                If Not _interrupted Then _gesture.Commit()
            Finally
                Clear()
            End Try
            Return True
        End Function

        Public Sub Cancel()
            Try
                _gesture.Cancel()
            Finally
                Clear()
            End Try
        End Sub

        Private Sub Interrupt()
            ' Leaves _pressed intact, so Release can drain it and Clear then lifts the
            ' interruption.
            _gesture.Cancel()
            _scene = Nothing
            _target = Nothing
            _interrupted = True
        End Sub

        Private Sub Clear()
            _pressed.Clear()
            _scene = Nothing
            _target = Nothing
            _interrupted = False
            _xTicks = 0
            _yTicks = 0
            _zTicks = 0
        End Sub

        Private Shared Function Finite(value As Vector3) As Boolean
            Return Single.IsFinite(value.X) AndAlso
               Single.IsFinite(value.Y) AndAlso
               Single.IsFinite(value.Z)
        End Function

    End Class
End Namespace
