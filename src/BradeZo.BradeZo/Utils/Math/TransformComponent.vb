' Holds an editable transform as position, Euler degrees, scale, shear and pivot, and raises
' PropertyChanged when a setter changes a value. ToMatrix applies scale, shear, rotation and
' translation in that order and wraps the product around the pivot. TrySetMatrix runs the other
' way: it splits a matrix first without shear and then, if allowed, with it, and keeps a split
' only when that split's ToMatrix reads back within tolerance. SetOrientation turns a quaternion
' into the Euler degrees that Orientation and ToMatrix read, so both directions share one angle
' convention.
Imports System.ComponentModel
Imports System.Numerics

Namespace Utils.Math

    Public Class TransformComponent
        Implements INotifyPropertyChanged

        Private _position As Vector3 = Vector3.Zero
        Private _rotationEulerDegrees As Vector3 = Vector3.Zero
        Private _scale As Vector3 = New Vector3(1, 1, 1)
        ''' <summary>
        ''' Left at the default zero, which ToMatrix treats as no shear, taking the ComposeTRS path.
        ''' </summary>
        Private _shear As Vector3
        Private _pivot As Vector3 = Vector3.Zero
        Public Property Position As Vector3
            Get
                Return _position
            End Get
            Set(ByVal value As Vector3)
                ' Exact comparison, so writing an equal value raises no event; every setter below
                ' follows this pattern.
                If _position <> value Then
                    _position = value
                    OnPropertyChanged(NameOf(Position))
                End If
            End Set
        End Property

        Public Property RotationEulerDegrees As Vector3
            Get
                Return _rotationEulerDegrees
            End Get
            Set(ByVal value As Vector3)
                If _rotationEulerDegrees <> value Then
                    _rotationEulerDegrees = value
                    OnPropertyChanged(NameOf(RotationEulerDegrees))
                End If
            End Set
        End Property

        Public Property [Scale] As Vector3
            Get
                Return _scale
            End Get
            Set(ByVal value As Vector3)
                If _scale <> value Then
                    _scale = value
                    OnPropertyChanged(NameOf([Scale]))
                End If
            End Set
        End Property

        Public Property Shear As Vector3
            Get
                Return _shear
            End Get
            Set(ByVal value As Vector3)
                If _shear <> value Then
                    _shear = value
                    OnPropertyChanged(NameOf(Shear))
                End If
            End Set
        End Property

        Public Property Pivot As Vector3
            Get
                Return _pivot
            End Get
            Set(ByVal value As Vector3)
                If _pivot <> value Then
                    _pivot = value
                    OnPropertyChanged(NameOf(Pivot))
                End If
            End Set
        End Property

        ''' <summary>
        ''' Degrees map X to pitch, Y to yaw and Z to roll, the same mapping ToMatrix and Turn use,
        ''' so this quaternion is the rotation inside ToMatrix.
        ''' </summary>
        <Browsable(False)>
        Public ReadOnly Property Orientation As Quaternion
            Get
                Dim yaw = TransformUtils.DegreesToRadians(_rotationEulerDegrees.Y)
                Dim pitch = TransformUtils.DegreesToRadians(_rotationEulerDegrees.X)
                Dim roll = TransformUtils.DegreesToRadians(_rotationEulerDegrees.Z)
                Return Quaternion.CreateFromYawPitchRoll(yaw, pitch, roll)
            End Get
        End Property


        Public Shared Function Turn(ByVal degrees As Vector3) As Quaternion
            Return Quaternion.CreateFromYawPitchRoll(
                TransformUtils.DegreesToRadians(degrees.Y),
                TransformUtils.DegreesToRadians(degrees.X),
                TransformUtils.DegreesToRadians(degrees.Z))
        End Function

        Public Sub SetOrientation(ByVal q As Quaternion)
            ' Only a length of zero, or one below the smallest positive single, counts as empty
            ' and becomes the identity instead of being normalized.
            If q.LengthSquared <= Single.Epsilon Then
                q = Quaternion.Identity
            Else
                q = Quaternion.Normalize(q)
            End If

            ' The matrix equals Rz(roll) * Rx(pitch) * Ry(yaw), so its third row is (cos p sin y,
            ' -sin p, cos p cos y), and pitch lands in [-90°, 90°] because xy is |cos p|. For
            ' pitch 30° and yaw 0, M32 = -0.5 and xy ≈ 0.866, giving atan2(0.5, 0.866) = 30°.
            Dim m = Matrix4x4.CreateFromQuaternion(q)
            Dim xy = MathF.Sqrt(m.M31 * m.M31 + m.M33 * m.M33)
            Dim pitch = MathF.Atan2(-m.M32, xy)

            ' Near ±90° pitch, cos p vanishes and yaw and roll turn about the same axis, so yaw is
            ' read from the first row instead and roll below takes up the remainder.
            Dim yaw = If(xy > 1.0E-06F, MathF.Atan2(m.M31, m.M33), MathF.Atan2(-m.M13, m.M11))

            ' The transpose inverts the pitch-and-yaw rotation, leaving only the roll rotation
            ' about Z, whose M11 and M12 are cos r and sin r.
            Dim rollMatrix = m * Matrix4x4.Transpose(Matrix4x4.CreateRotationX(pitch) * Matrix4x4.CreateRotationY(yaw))
            Dim roll = MathF.Atan2(rollMatrix.M12, rollMatrix.M11)

            ' The stored triple can differ from one written earlier; a pitch past 90° comes back
            ' folded into range with yaw and roll shifted, describing the same rotation.
            _rotationEulerDegrees = New Vector3(
                TransformUtils.RadiansToDegrees(pitch),
                TransformUtils.RadiansToDegrees(yaw),
                TransformUtils.RadiansToDegrees(roll))

            ' Raised even when the angles did not change, unlike the property setter.
            OnPropertyChanged(NameOf(RotationEulerDegrees))
        End Sub


        ''' <summary>
        ''' Local axes turned by Orientation only; scale, shear and pivot do not enter.
        ''' </summary>
        <Browsable(False)>
        Public ReadOnly Property AxisX As Vector3
            Get
                Return Vector3.Transform(Vector3.UnitX, Orientation)
            End Get
        End Property

        <Browsable(False)>
        Public ReadOnly Property AxisY As Vector3
            Get
                Return Vector3.Transform(Vector3.UnitY, Orientation)
            End Get
        End Property

        <Browsable(False)>
        Public ReadOnly Property AxisZ As Vector3
            Get
                Return Vector3.Transform(Vector3.UnitZ, Orientation)
            End Get
        End Property


        Public Function ToMatrix() As Matrix4x4
            Dim yaw = TransformUtils.DegreesToRadians(Me.RotationEulerDegrees.Y)
            Dim pitch = TransformUtils.DegreesToRadians(Me.RotationEulerDegrees.X)
            Dim roll = TransformUtils.DegreesToRadians(Me.RotationEulerDegrees.Z)
            Dim rot = Quaternion.CreateFromYawPitchRoll(yaw, pitch, roll)

            Dim unpivoted As Matrix4x4
            ' With zero shear the ComposeTRS product equals the sheared one with an identity
            ' shear, so both branches agree. Row vectors mean scale acts first and translation
            ' last.
            If _shear = Vector3.Zero Then
                unpivoted = TransformUtils.ComposeTRS(Me.Position, rot, Me.Scale)
            Else
                unpivoted = Matrix4x4.CreateScale(Me.Scale) * ShearMatrix(_shear) * Matrix4x4.CreateFromQuaternion(rot) * Matrix4x4.CreateTranslation(Me.Position)
            End If
            Return TransformUtils.ComposeAroundPivot(unpivoted, _pivot)
        End Function

        ''' <summary>
        ''' Under row vectors a point (x, y, z) becomes (x + X·y + Y·z, y + Z·z, z), a unit
        ''' upper-triangular map that TryDecomposeSheared recovers.
        ''' </summary>
        Private Shared Function ShearMatrix(ByVal shear As Vector3) As Matrix4x4
            Dim m = Matrix4x4.Identity
            m.M21 = shear.X
            m.M31 = shear.Y
            m.M32 = shear.Z
            Return m
        End Function

        ''' <summary>
        ''' Inverts Scale * Shear * Rotation by Gram-Schmidt on the rows. Row one gives the X scale
        ''' and axis, and row two's part along that axis gives the X shear, with its remainder
        ''' giving the Y scale and axis. Row three's signed height along their cross product gives a
        ''' Z scale whose sign carries any mirroring. Rows (2,0,0), (1,3,0), (0,0,4) yield scale
        ''' (2,3,4), shear (1/3,0,0) and no rotation.
        ''' </summary>
        Private Shared Function TryDecomposeSheared(ByVal matrix As Matrix4x4, ByRef scale As Vector3, ByRef shear As Vector3, ByRef rotation As Quaternion) As Boolean
            Dim ux As New Vector3(matrix.M11, matrix.M12, matrix.M13)
            Dim uy As New Vector3(matrix.M21, matrix.M22, matrix.M23)
            Dim uz As New Vector3(matrix.M31, matrix.M32, matrix.M33)
            Dim sx As Single = ux.Length()
            If Not (sx > 0.0F) Then Return False
            Dim x As Vector3 = ux / sx
            Dim txy As Single = Vector3.Dot(uy, x)
            Dim residual As Vector3 = uy - txy * x
            Dim sy As Single = residual.Length()
            ' A failure here or at gamma means a row lies nearly in the span of earlier rows,
            ' measured against sx, so an axis would be undefined; the ByRef outputs are then left
            ' unassigned.
            If Not (sy > 0.000000000001F * sx) Then Return False
            Dim y As Vector3 = residual / sy
            Dim txz As Single = Vector3.Dot(uz, x)
            Dim tyz As Single = Vector3.Dot(uz, y)
            Dim axis3 As Vector3 = Vector3.Cross(x, y)
            Dim gamma As Single = Vector3.Dot(uz - txz * x - tyz * y, axis3)
            If Not (MathF.Abs(gamma) > 0.000000000001F * sx) Then Return False
            scale = New Vector3(sx, sy, gamma)
            shear = New Vector3(txy / sy, txz / gamma, tyz / gamma)
            ' The axes x, y and their cross product are orthonormal and right-handed, so this is a
            ' proper rotation even when the input mirrors.
            rotation = Quaternion.CreateFromRotationMatrix(
                New Matrix4x4(x.X, x.Y, x.Z, 0, y.X, y.Y, y.Z, 0, axis3.X, axis3.Y, axis3.Z, 0, 0, 0, 0, 1))
            Return True
        End Function

        Public Function TrySetMatrix(ByVal matrix As Matrix4x4, ByRef diagnostic As String, Optional ByVal allowShear As Boolean = True) As Boolean
            diagnostic = Nothing
            Dim values As Single() = MatrixValues(matrix)
            ' Passing Nothing discards the inverse; only its success is wanted.
            If values.Any(Function(value As Single) Not Single.IsFinite(value)) OrElse Not Matrix4x4.Invert(matrix, Nothing) Then
                diagnostic = "The transform must be finite and invertible."
                Return False
            End If

            ' A candidate state is accepted only when its matrix reads back as the requested one.
            Dim roundTrips =
                Function(candidate As TransformComponent) As Boolean
                    ' Each of the 16 entries, fourth column included, must match within 1e-4
                    ' relative for values over 1 and 1e-4 absolute below; an entry of 500 allows
                    ' 0.05. ToMatrix builds only matrices whose fourth column is (0, 0, 0, 1), so
                    ' any other fourth column never matches.
                    Dim readBack As Single() = MatrixValues(candidate.ToMatrix())
                    For i As Integer = 0 To values.Length - 1
                        If Not Single.IsFinite(readBack(i)) OrElse
                           MathF.Abs(values(i) - readBack(i)) > 0.0001F * MathF.Max(1.0F, MathF.Abs(values(i))) Then Return False
                    Next
                    Return True
                End Function

            ' The pivot folds into the position: the unpivoted matrix moves the origin
            ' to the pivot's image less the pivot.
            Dim newPosition As Vector3 = Vector3.Transform(Me.Pivot, matrix) - Me.Pivot
            Dim decomposedScale As Vector3
            Dim decomposedRotation As Quaternion
            Dim decomposedTranslation As Vector3
            Dim accepted As TransformComponent = Nothing
            ' Whatever Decompose returns is only a candidate that the round trip must confirm, and
            ' a zero scale component is refused outright.
            If Matrix4x4.Decompose(matrix, decomposedScale, decomposedRotation, decomposedTranslation) AndAlso
                decomposedScale.X <> 0.0F AndAlso decomposedScale.Y <> 0.0F AndAlso decomposedScale.Z <> 0.0F Then
                ' The candidate starts without shear, so a stale shear cannot survive
                ' an edit that no longer needs one.
                accepted = New TransformComponent With {
                    .Pivot = Me.Pivot,
                    .Scale = decomposedScale,
                    .Position = newPosition
                }
                accepted.SetOrientation(decomposedRotation)
                If Not roundTrips(accepted) Then accepted = Nothing
            End If
            If accepted Is Nothing Then
                ' Reached both when Decompose fails and when its candidate misses the round trip.
                If Not allowShear Then
                    diagnostic = "This transform requires local shear, which cannot be stored here: a bone and a keyed pose hold only a move, a turn and a scale."
                    Return False
                End If
                Dim decomposedShear As Vector3
                ' Reuses decomposedScale and decomposedRotation as outputs; on failure they keep
                ' the unsheared values, but accepted stays Nothing, so they go unused.
                If TryDecomposeSheared(matrix, decomposedScale, decomposedShear, decomposedRotation) Then
                    accepted = New TransformComponent With {
                        .Pivot = Me.Pivot,
                        .Scale = decomposedScale,
                        .Shear = decomposedShear,
                        .Position = newPosition
                    }
                    accepted.SetOrientation(decomposedRotation)
                    If Not roundTrips(accepted) Then accepted = Nothing
                End If
                If accepted Is Nothing Then
                    diagnostic = "The transform is too nearly flat to be stored."
                    Return False
                End If
            End If

            ' Nothing is written until a candidate passes, so a failed call leaves this component
            ' and its pivot untouched. Values go through the setters in this order, giving one
            ' event per changed property, and a Position handler still sees the old scale.
            Me.Position = accepted.Position
            Me.Scale = accepted.Scale
            Me.RotationEulerDegrees = accepted.RotationEulerDegrees
            Me.Shear = accepted.Shear
            Return True
        End Function

        Private Shared Function MatrixValues(ByVal matrix As Matrix4x4) As Single()
            Return {matrix.M11, matrix.M12, matrix.M13, matrix.M14,
                    matrix.M21, matrix.M22, matrix.M23, matrix.M24,
                    matrix.M31, matrix.M32, matrix.M33, matrix.M34,
                    matrix.M41, matrix.M42, matrix.M43, matrix.M44}
        End Function

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        ''' <summary>
        ''' Callers here pass NameOf explicitly; CallerMemberName fills the name only when it is
        ''' omitted.
        ''' </summary>
        Protected Sub OnPropertyChanged(
        <System.Runtime.CompilerServices.CallerMemberName> Optional ByVal propertyName As String = Nothing)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        End Sub

    End Class

End Namespace
