Imports System.Numerics
Imports BradeZo.BradeZo.Utils.Math

Namespace Core.Scene.SceneGraph

    ''' <summary>
    ''' The local motion of a node – position, turn and scale – based on the time. Each component is given as a vector;
    ''' the turn as a vector of Euler angles in degrees.
    ''' <br/>
    ''' An animation holds three channels, each key of which holds a point in time and one value. When evaluating, 
    ''' the channel interpolates its value between the two keys closest to the moment, based on the easing of the earlier 
    ''' key. Two keys of one channel cannot be at the same time, while keys of different channels can. If there are no 
    ''' keys at all in the channel of a component, the given fallback value is used.
    ''' </summary>
    Public NotInheritable Class NodeAnimation
        Implements IEquatable(Of NodeAnimation)

        ''' <summary>
        ''' The number of channels of the animation.
        ''' </summary>
        Public Const ChannelCount As Integer = 3

        ''' <summary>
        ''' How many keys a single channel can have.
        ''' </summary>
        Public Const MaxKeys As Integer = 4096

        ''' <summary>
        ''' Time gap, within which two key frames of a channel are taken as one moment.
        ''' </summary>
        Public Const SameTime As Single = 0.0005F

        ''' <summary>
        ''' Indexed by AnimationChannel: 0 position, 1 rotation, 2 scale, the order FromChannels
        ''' builds. Each inner array is sorted by time and never changed in place, so new animations
        ''' share untouched channels with the old one.
        ''' </summary>
        Private ReadOnly _channels As Keyframe()()

        ''' <summary>
        ''' An animation without a single key – the state in which a new node starts.
        ''' </summary>
        Public Shared ReadOnly Empty As New NodeAnimation(
            New Keyframe()() {Array.Empty(Of Keyframe)(), Array.Empty(Of Keyframe)(), Array.Empty(Of Keyframe)()})

        ''' <summary>
        ''' Keeps the array as given without copying; every caller passes a freshly built outer
        ''' array.
        ''' </summary>
        Private Sub New(channels As Keyframe()())
            _channels = channels
        End Sub

        ''' <summary>
        ''' Creates an animation from the list of its channels, where each channel should be given as a separate array of keys. 
        ''' The keys are reordered by time. Times beyond a million seconds, times lower than zero and not finite values are 
        ''' considered an input error, which is checked in <see cref="ValidationError"/>.
        ''' </summary>
        Public Shared Function FromChannels(position As IEnumerable(Of Keyframe),
                                            rotation As IEnumerable(Of Keyframe),
                                            scale As IEnumerable(Of Keyframe)) As NodeAnimation
            Dim channels = {position, rotation, scale}.Select(
                Function(channelKeys)
                    ' A missing channel becomes empty. OrderBy is stable, so keys at equal times
                    ' keep their input order and are left for ValidationError to report.
                    Return If(channelKeys, Array.Empty(Of Keyframe)()).OrderBy(Function(key) key.Time).ToArray()
                End Function)
            Return New NodeAnimation(channels.ToArray())
        End Function

        ''' <summary>
        ''' Shows that the animation has no keys in any of the channels.
        ''' </summary>
        Public ReadOnly Property IsEmpty As Boolean
            Get
                Return _channels.All(Function(channelKeys) channelKeys.Length = 0)
            End Get
        End Property

        ''' <summary>
        ''' Shows that the animation has a key in the channel.
        ''' </summary>
        Public Function HasKeys(channel As AnimationChannel) As Boolean
            Return _channels(channel).Length > 0
        End Function

        ''' <summary>
        ''' The keys of the channel, ordered by time.
        ''' </summary>
        Public Function Keys(channel As AnimationChannel) As Keyframe()
            ' Keyframe is a structure, so the clone lets callers edit the result without touching
            ' this animation.
            Return CType(_channels(channel).Clone(), Keyframe())
        End Function

        ''' <summary>
        ''' The time of all keys added together, ordered and without repetition – the moments in which the motion could 
        ''' change.
        ''' </summary>
        Public Function KeyTimes() As Single()
            Dim times As New List(Of Single)()
            For Each time In _channels.SelectMany(Function(channelKeys) channelKeys).Select(Function(key) key.Time).OrderBy(Function(value) value)
                ' Compares with the last kept time, not the previous one: 1.0, 1.0004, 1.0008
                ' gives 1.0 and 1.0008.
                If times.Count = 0 OrElse time - times(times.Count - 1) > SameTime Then
                    times.Add(time)
                End If
            Next
            Return times.ToArray()
        End Function

        ''' <summary>
        ''' A new animation, where the value of the channel has been set at the time; a key at the same time is replaced 
        ''' with the new one.
        ''' </summary>
        Public Function WithKey(channel As AnimationChannel, time As Single, value As Vector3,
                                Optional ease As KeyEase = KeyEase.Smooth) As NodeAnimation
            Dim channels = CType(_channels.Clone(), Keyframe()())
            ' Dropping every key within SameTime first means the new key never sits too close to
            ' an old one in this channel.
            channels(channel) = _channels(channel).Where(Function(key) MathF.Abs(key.Time - time) > SameTime) _
                                                  .Append(New Keyframe(time, value, ease)) _
                                                  .OrderBy(Function(key) key.Time) _
                                                  .ToArray()
            Return New NodeAnimation(channels)
        End Function

        ''' <summary>
        ''' A new animation, where the keys at the given time have been removed from all channels (or only from the given 
        ''' channel).
        ''' </summary>
        Public Function WithoutKey(time As Single, Optional channel As AnimationChannel? = Nothing) As NodeAnimation
            Dim channels = CType(_channels.Clone(), Keyframe()())
            For i = 0 To ChannelCount - 1
                If Not channel.HasValue OrElse channel.Value = i Then
                    channels(i) = _channels(i).Where(Function(key) MathF.Abs(key.Time - time) > SameTime).ToArray()
                End If
            Next
            Return New NodeAnimation(channels)
        End Function

        ''' <summary>
        ''' The value of the channel interpolated at the time. If there are no keys in the channel, it gives back the value 
        ''' <paramref name="fallback"/>. The turning channel should rather be evaluated with <see cref="EvaluateTurn"/>, 
        ''' which interpolates the turn itself instead of the angles.
        ''' </summary>
        Public Function Evaluate(channel As AnimationChannel, time As Single, fallback As Vector3) As Vector3
            Dim channelKeys = _channels(channel)
            If channelKeys.Length = 0 Then Return fallback
            ' Before the first key and after the last the value holds, so at least two keys are
            ' needed for any motion.
            If time <= channelKeys(0).Time Then Return channelKeys(0).Value
            If time >= channelKeys.Last().Time Then Return channelKeys.Last().Value

            ' Time lies strictly between the first and last key here, so a key after it
            ' exists and the loop stops in range; i ends at the first key later than time.
            Dim i = 1
            While channelKeys(i).Time <= time
                i += 1
            End While
            Dim previousKey = channelKeys(i - 1)
            Dim nextKey = channelKeys(i)
            ' t runs over [0, 1); the floor on the gap avoids a division by zero when two keys
            ' share a time.
            Dim t = (time - previousKey.Time) / MathF.Max(nextKey.Time - previousKey.Time, 0.000001F)
            Select Case previousKey.Ease
                Case KeyEase.Step
                    Return previousKey.Value
                Case KeyEase.Smooth
                    ' Smoothstep: t = 0.25 becomes 0.15625, and the ends stay at 0 and 1. Any
                    ' easing besides Step and Smooth falls through to a straight blend.
                    t = t * t * (3 - 2 * t)
            End Select
            Return Vector3.Lerp(previousKey.Value, nextKey.Value, t)
        End Function

        ''' <summary>
        ''' The value of the turning channel interpolated at the time so that it turns at a constant speed through the 
        ''' given easing. If there are no keys in the channel it gives back the value <paramref name="fallback"/>.
        ''' </summary>
        Public Function EvaluateTurn(time As Single, fallback As Vector3) As Vector3
            Dim channelKeys = _channels(AnimationChannel.Rotation)
            If channelKeys.Length = 0 Then Return fallback
            If time <= channelKeys(0).Time Then Return channelKeys(0).Value
            If time >= channelKeys.Last().Time Then Return channelKeys.Last().Value

            Dim i = 1
            While channelKeys(i).Time <= time
                i += 1
            End While
            Dim previousKey = channelKeys(i - 1)
            Dim nextKey = channelKeys(i)
            Dim t = (time - previousKey.Time) / MathF.Max(nextKey.Time - previousKey.Time, 0.000001F)
            Select Case previousKey.Ease
                Case KeyEase.Step
                    Return previousKey.Value
                Case KeyEase.Smooth
                    t = t * t * (3 - 2 * t)
            End Select
            ' Blends the orientations instead of the three angles, then reads the result back as
            ' Euler degrees through a fresh component.
            Dim turn = Quaternion.Slerp(TransformComponent.Turn(previousKey.Value), TransformComponent.Turn(nextKey.Value), t)
            Dim component As New TransformComponent()
            component.SetOrientation(turn)
            Return component.RotationEulerDegrees
        End Function

        ''' <summary>
        ''' Checks that the keys meet the limitations of the channels, otherwise it gives back an error description as a 
        ''' string. A channel has at most <see cref="MaxKeys"/> keys, times lie between 0 and a million seconds, values 
        ''' are finite, the easing is known, no two keys of a channel are at the same time and no scale key is zero.
        ''' </summary>
        Public Function ValidationError() As String
            For Each channelKeys In _channels
                ' The count is checked before any key, so an oversized channel reports only this
                ' message.
                If channelKeys.Length > MaxKeys Then Return "A channel can have up to 4096 keys."
                For i = 0 To channelKeys.Length - 1
                    Dim key = channelKeys(i)
                    If Not Single.IsFinite(key.Time) OrElse key.Time < 0 OrElse key.Time > 1000000 Then _
                        Return "Key times must be between 0 and one million seconds."
                    If Not Single.IsFinite(key.Value.X) OrElse Not Single.IsFinite(key.Value.Y) OrElse Not Single.IsFinite(key.Value.Z) Then _
                        Return "Key values must be finite."
                    If Not [Enum].IsDefined(GetType(KeyEase), key.Ease) Then Return "Unknown key easing."
                    ' Relies on the keys being sorted, so a too-close pair is always adjacent.
                    If i > 0 AndAlso key.Time - channelKeys(i - 1).Time <= SameTime Then _
                        Return "Two keys of a channel cannot be at the same time."
                Next
            Next
            ' Any zero axis fails, including negative zero; negative scales pass.
            If _channels(AnimationChannel.Scale).Any(Function(key) key.Value.X = 0 OrElse key.Value.Y = 0 OrElse key.Value.Z = 0) Then _
                Return "A scale key cannot be zero."
            Return Nothing
        End Function

        ''' <inheritdoc/>
        Public Overloads Function Equals(other As NodeAnimation) As Boolean Implements IEquatable(Of NodeAnimation).Equals
            If other Is Nothing Then Return False
            For i = 0 To ChannelCount - 1
                With (_channels(i), other._channels(i))
                    If .Item1.Length <> .Item2.Length Then Return False
                    For j = 0 To .Item1.Length - 1
                        With (.Item1(j), .Item2(j))
                            ' Times are compared exactly, without the SameTime tolerance.
                            If .Item1.Time <> .Item2.Time OrElse .Item1.Value <> .Item2.Value OrElse .Item1.Ease <> .Item2.Ease Then Return False
                        End With
                    Next
                End With
            Next
            Return True
        End Function

        Public Overrides Function Equals(obj As Object) As Boolean
            Return Equals(TryCast(obj, NodeAnimation))
        End Function

        Public Overrides Function GetHashCode() As Integer
            ' Only the key counts are hashed; equal animations always have equal counts, so this
            ' agrees with Equals.
            Return HashCode.Combine(_channels(0).Length, _channels(1).Length, _channels(2).Length)
        End Function

    End Class

End Namespace
