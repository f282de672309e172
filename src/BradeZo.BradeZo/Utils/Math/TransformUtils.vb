' Thin wrappers over the System.Numerics matrix builders, plus degree and radian conversion.
' Matrices follow the row-vector convention, so in A * B the transform A acts first, and
' ComposeTRS therefore scales, then turns, then moves.
Imports System.Numerics

Namespace Utils.Math

    Public Module TransformUtils

        Public Function Translation(ByVal offset As Vector3) As Matrix4x4
            Return Matrix4x4.CreateTranslation(offset)
        End Function

        Public Function RotationX(ByVal radians As Single) As Matrix4x4
            Return Matrix4x4.CreateRotationX(radians)
        End Function

        Public Function RotationY(ByVal radians As Single) As Matrix4x4
            Return Matrix4x4.CreateRotationY(radians)
        End Function

        Public Function RotationZ(ByVal radians As Single) As Matrix4x4
            Return Matrix4x4.CreateRotationZ(radians)
        End Function

        Public Function RotationYawPitchRoll(ByVal yaw As Single, ByVal pitch As Single, ByVal roll As Single) As Matrix4x4
            Return Matrix4x4.CreateFromYawPitchRoll(yaw, pitch, roll)
        End Function

        Public Function Rotation(ByVal quat As Quaternion) As Matrix4x4
            Return Matrix4x4.CreateFromQuaternion(quat)
        End Function

        Public Function ScaleUniform(ByVal scale As Single) As Matrix4x4
            Return Matrix4x4.CreateScale(scale)
        End Function

        Public Function ScaleNonUniform(ByVal scale As Vector3) As Matrix4x4
            Return Matrix4x4.CreateScale(scale)
        End Function

        Public Function ComposeTRS(ByVal translation As Vector3, ByVal rotation As Quaternion, ByVal scale As Vector3) As Matrix4x4
            Return Matrix4x4.CreateScale(scale) * Matrix4x4.CreateFromQuaternion(rotation) * Matrix4x4.CreateTranslation(translation)
        End Function

        ''' <summary>
        ''' Moves the pivot to the origin, applies m, then moves back, so m's linear part acts about
        ''' the pivot. The pivot itself lands at pivot plus m's translation, and it stays put when
        ''' that translation is zero.
        ''' </summary>
        Public Function ComposeAroundPivot(ByVal m As Matrix4x4, ByVal pivot As Vector3) As Matrix4x4
            Return Matrix4x4.CreateTranslation(-pivot) * m * Matrix4x4.CreateTranslation(pivot)
        End Function

        Public Function DegreesToRadians(ByVal deg As Single) As Single
            ' The factor is π/180 in single precision; 90 degrees gives about 1.5707964.
            Return deg * 0.0174532924F
        End Function

        Public Function RadiansToDegrees(ByVal rad As Single) As Single
            ' The factor is 180/π, so a round trip through both conversions drifts only by float
            ' rounding.
            Return rad * 57.2957802F
        End Function


    End Module

End Namespace
