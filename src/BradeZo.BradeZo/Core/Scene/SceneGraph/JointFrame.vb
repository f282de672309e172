' One joint's local scale, rotation and translation, and a clip resampled onto a skeleton as a
' table of poses by frame, then joint. JointPose converts to and from matrices and interpolates
' two poses. RetargetedClip turns a time into two neighbouring frames and a fraction, then blends
' with JointPose.Blend. Its constructor is Friend, so only code in this assembly builds one.
Imports System.Numerics

Namespace Core.Scene.SceneGraph

    ''' <summary>Where one bone lies in one frame, apart from every bone it hangs from.</summary>
    Public Structure JointPose
        Public Scale As Vector3
        Public Turn As Quaternion
        Public Place As Vector3

        ''' <summary>As an animation counts the matrix, SRT order.</summary>
        Public Function ToMatrix() As Matrix4x4
            ' With System.Numerics row vectors, a point is scaled, then rotated, then moved.
            Return Matrix4x4.CreateScale(Scale) * Matrix4x4.CreateFromQuaternion(Turn) * Matrix4x4.CreateTranslation(Place)
        End Function

        ''' <summary>
        ''' A share of 0 gives a and 1 gives b; scale and place blend linearly, and rotation blends
        ''' by slerp.
        ''' </summary>
        Public Shared Function Blend(a As JointPose, b As JointPose, share As Single) As JointPose
            Return New JointPose() With {
                .Scale = Vector3.Lerp(a.Scale, b.Scale, share),
                .Turn = Quaternion.Slerp(a.Turn, b.Turn, share),
                .Place = Vector3.Lerp(a.Place, b.Place, share)
            }
        End Function

        Public Shared Function [Of](matrix As Matrix4x4) As JointPose
            Dim scaleV As Vector3, turnQ As Quaternion, placeV As Vector3
            If Matrix4x4.Decompose(matrix, scaleV, turnQ, placeV) Then
                Return New JointPose() With {.Scale = scaleV, .Turn = Quaternion.Normalize(turnQ), .Place = placeV}
            Else
                ' When Decompose fails, the pose keeps only the translation, with unit scale and
                ' no rotation.
                Return New JointPose() With {.Scale = Vector3.One, .Turn = Quaternion.Identity, .Place = matrix.Translation}
            End If
        End Function
    End Structure

    ''' <summary>
    ''' <para>
    ''' A clip wrapped to one character's <c>skeleton</c>, by joint index.
    ''' </para>
    ''' </summary>
    Public NotInheritable Class RetargetedClip

        Public ReadOnly Property Name As String
        Public ReadOnly Property Duration As Single
        Public ReadOnly Property FramesPerSecond As Single

        ''' <summary>
        ''' Indexed as Frames(frame)(joint). Sampling reads each frame at the joint count of the
        ''' first frame it picks. An empty Frames makes Math.Clamp throw, because its upper bound
        ''' falls below zero.
        ''' </summary>
        Public ReadOnly Property Frames As JointPose()()

        ''' <summary>Names paired up.</summary>
        Public ReadOnly Property Matched As Integer

        Friend Sub New(name As String, duration As Single, fps As Single, frames As JointPose()(), matched As Integer)
            Me.Name = name
            Me.Duration = duration
            Me.FramesPerSecond = fps
            Me.Frames = frames
            Me.Matched = matched
        End Sub

        Public Function Sample(time As Single) As JointPose()
            Dim at = Math.Clamp(time, 0.0F, Duration) * FramesPerSecond
            ' Example at 30 frames per second: time 0.51 gives at 15.3, frames 15 and 16, and
            ' share 0.3. With 30 frames and Duration 1, at is 30, first clamps to 29, share
            ' reaches 1 and frame 29 comes back.
            Dim first = Math.Clamp(CInt(Math.Floor(at)), 0, Frames.Length - 1)
            Dim last = Math.Min(first + 1, Frames.Length - 1)
            Dim share = Math.Clamp(at - first, 0.0F, 1.0F)
            Dim p = Frames(first), q = Frames(last)
            ' The result is a fresh array, so callers may change it without touching Frames.
            Dim result = New JointPose(p.Length - 1) {}
            For index As Integer = 0 To p.Length - 1
                result(index) = If(share <= 0, p(index), JointPose.Blend(p(index), q(index), share))
            Next
            Return result
        End Function

        Public Function SampleJoint(time As Single, joint As Integer) As JointPose
            Dim at = Math.Clamp(time, 0.0F, Duration) * FramesPerSecond
            Dim first = Math.Clamp(CInt(Math.Floor(at)), 0, Frames.Length - 1)
            Dim last = Math.Min(first + 1, Frames.Length - 1)
            Dim share = Math.Clamp(at - first, 0.0F, 1.0F)
            If share <= 0 Then Return Frames(first)(joint)
            Return JointPose.Blend(Frames(first)(joint), Frames(last)(joint), share)
        End Function
    End Class

End Namespace
