' Filters a position, Euler rotation and scale through per-axis locks, then bounds the scale, and
' hands the three back as one tuple without touching any other state.
Imports System.Numerics

Namespace Utils.Math

    Public Class TransformConstraints
        ''' <summary>
        ''' Each component acts as a flag: any nonzero value locks that axis, so 0.5 locks as firmly
        ''' as 1.
        ''' </summary>
        Public Property LockPositionAxes As Vector3
        Public Property LockRotationAxes As Vector3
        Public Property LockScaleAxes As Vector3


        Public Property MinScale As Vector3 = New Vector3(0.001F, 0.001F, 0.001F)
        Public Property MaxScale As Vector3 = New Vector3(1000, 1000, 1000)

        Public Sub New()
            LockPositionAxes = Vector3.Zero
            LockRotationAxes = Vector3.Zero
            LockScaleAxes = Vector3.Zero
        End Sub

        Public Function Apply(ByVal position As Vector3, ByVal rotationEulerDeg As Vector3, ByVal [scale] As Vector3) As (Vector3, Vector3, Vector3)
            Dim newPosition As New Vector3(
                If(LockPositionAxes.X <> 0.0F, 0.0F, position.X),
                If(LockPositionAxes.Y <> 0.0F, 0.0F, position.Y),
                If(LockPositionAxes.Z <> 0.0F, 0.0F, position.Z))

            Dim newRotationEuler As New Vector3(
                If(LockRotationAxes.X <> 0.0F, 0.0F, rotationEulerDeg.X),
                If(LockRotationAxes.Y <> 0.0F, 0.0F, rotationEulerDeg.Y),
                If(LockRotationAxes.Z <> 0.0F, 0.0F, rotationEulerDeg.Z))

            ' A locked scale axis resets to 1, not to the incoming value, just as locked position
            ' and rotation axes reset to 0. That 1 already lies within the default MinScale and
            ' MaxScale.
            Dim newScale As New Vector3(
                If(LockScaleAxes.X <> 0.0F, 1.0F, [scale].X),
                If(LockScaleAxes.Y <> 0.0F, 1.0F, [scale].Y),
                If(LockScaleAxes.Z <> 0.0F, 1.0F, [scale].Z))
            newScale = MathUtils.Clamp(newScale, MinScale, MaxScale)

            Return (newPosition, newRotationEuler, newScale)
        End Function


    End Class

End Namespace
