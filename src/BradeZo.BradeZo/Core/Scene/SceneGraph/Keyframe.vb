Imports System.Numerics

Namespace Core.Scene.SceneGraph

    ''' <summary>
    ''' A key frame of a channel, which holds the value at the time. The easing tells how the value changes between this 
    ''' key and the next one. Two keys of a channel must be more than 0.0005 apart in time.
    ''' </summary>
    Public Structure Keyframe

        ''' <summary>
        ''' A structure, so copying a key or cloning an array of keys copies its time, value and
        ''' easing.
        ''' </summary>
        Public Sub New(time As Single, value As Vector3, Optional ease As KeyEase = KeyEase.Smooth)
            Me.Time = time
            Me.Value = value
            Me.Ease = ease
        End Sub

        Public Time As Single

        Public Value As Vector3

        Public Ease As KeyEase

    End Structure

End Namespace
