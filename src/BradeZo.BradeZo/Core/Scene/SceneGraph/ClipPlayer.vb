Imports System.Collections.Concurrent
Imports System.Numerics
Imports BradeZo
Imports BradeZo.MeshImport


Namespace Core.Scene.SceneGraph

    ''' <summary>
    ''' Mounts windows of animation clips on a character's skeleton and makes them play together, fading each into the next,
    ''' whether they cycle back on themselves or play once, and turns that motion into the placement of the character's
    ''' joints and into its travel over the ground.
    ''' </summary>
    Public Module ClipPlayer

        ''' <summary>
        ''' The animations already retargeted, keyed by the asset and the file, with the instant the file was last written.
        ''' </summary>
        Private ReadOnly Cache As New ConcurrentDictionary(Of String, (Modified As Date, Clip As RetargetedClip))(StringComparer.OrdinalIgnoreCase)

        ''' <summary> Loads an animation from a file and retargets it to <paramref name="asset"/>'s skeleton, read once until the file changes. </summary>
        Public Function Load(asset As MeshAsset, source As String) As RetargetedClip
            If asset Is Nothing Then Throw New ArgumentNullException(NameOf(asset))
            If String.IsNullOrWhiteSpace(source) Then Throw New ArgumentException("A clip's file is needed.", NameOf(source))

            Dim full As String = IO.Path.GetFullPath(source)
            If Not IO.File.Exists(full) Then Throw New IO.FileNotFoundException("The animation file was not found.", full)

            Dim seenAt As Date = IO.File.GetLastWriteTimeUtc(full)
            Dim key As String = asset.Source & "|" & full
            Dim cached As (Modified As Date, Clip As RetargetedClip) = Nothing
            ' A cached clip is reused only while the file's write time is unchanged; a rewritten
            ' file is read and retargeted again.
            If Cache.TryGetValue(key, cached) AndAlso cached.Modified = seenAt Then Return cached.Clip

            Dim made As RetargetedClip = Retarget(asset, SkeletalMeshReader.ReadAnimation(full, 30.0F))
            Cache(key) = (seenAt, made)
            Return made
        End Function

        ''' <summary>
        ''' Loads an animation as far as the file allows: when the file is missing, damaged, or cannot be read, Nothing comes
        ''' back instead of an exception.
        ''' </summary>
        Public Function TryLoad(asset As MeshAsset, source As String) As RetargetedClip
            Try
                Return Load(asset, source)
            Catch ex As Exception When TypeOf ex Is IO.IOException OrElse TypeOf ex Is IO.InvalidDataException _
                                 OrElse TypeOf ex Is ArgumentException OrElse TypeOf ex Is UnauthorizedAccessException _
                                 OrElse TypeOf ex Is NotSupportedException OrElse TypeOf ex Is InvalidOperationException
                Return Nothing
            End Try
        End Function

        Private Function Bare(name As String) As String
            ' For example, "rig:Hips " and "a|b:hips" both become "hips".
            Dim cut As Integer = Math.Max(name.LastIndexOf(":"c), name.LastIndexOf("|"c))
            Return (If(cut >= 0, name.Substring(cut + 1), name)).Trim().ToLowerInvariant()
        End Function

        ''' <summary>
        ''' Makes an animation into the skeleton of a character, naming every joint the character has in its place: where the
        ''' joint of the animation matches the name, that path is carried, and where it does not the matrix of rest reigns, so
        ''' that the animation of one character animates no whit of another.
        ''' </summary>
        Public Function Retarget(asset As MeshAsset, animation As ImportedAnimation) As RetargetedClip
            Dim joints As List(Of ImportedJoint) = asset.Imported.Joints
            Dim nodeOf As New Dictionary(Of String, Integer)(StringComparer.Ordinal)
            Dim leafOf As New Dictionary(Of String, Integer)(StringComparer.Ordinal)
            For i As Integer = 0 To animation.NodeNames.Length - 1
                ' TryAdd keeps the first node with a given name. Bare names can collide across
                ' prefixes, and the earliest one wins.
                nodeOf.TryAdd(animation.NodeNames(i), i)
                leafOf.TryAdd(Bare(animation.NodeNames(i)), i)
            Next

            Dim nodeFor(joints.Count - 1) As Integer
            For j As Integer = 0 To joints.Count - 1
                Dim found As Integer
                ' An exact name is tried first, then the bare name. -1 leaves the joint at its
                ' rest pose.
                nodeFor(j) = If(nodeOf.TryGetValue(joints(j).Name, found), found,
                        If(leafOf.TryGetValue(Bare(joints(j).Name), found), found, -1))
            Next

            Dim fitted As Integer = nodeFor.Count(Function(node) node >= 0)
            ' TryLoad catches this exception, so Prepare simply skips a clip made for another
            ' skeleton.
            If fitted = 0 Then Throw New InvalidOperationException("None of the animation's joints is named as one of the character's: it was made for another skeleton.")

            ' This is the ratio of the animation's units to the character's. The character's scale
            ' is floored so it is never divided by zero. Example: 0.01 / 1 = 0.01 turns a root
            ' offset of 150 into 1.5.
            Dim unitRatio As Single = animation.UnitScale / MathF.Max(asset.Imported.UnitScale, 0.000001F)

            Dim restLocal(joints.Count - 1) As Matrix4x4
            For j As Integer = 0 To joints.Count - 1
                Dim parent As Integer = joints(j).Parent
                Dim inverse As Matrix4x4
                ' With System.Numerics row vectors, world = local * parentWorld, so local = world
                ' * inverse(parentWorld). When the parent cannot be inverted, the world matrix is
                ' used as the local one.
                restLocal(j) = If(parent >= 0 AndAlso Matrix4x4.Invert(joints(parent).RestWorld, inverse), joints(j).RestWorld * inverse, joints(j).RestWorld)
            Next

            Dim poses(animation.Frames.Length - 1)() As JointPose
            For k As Integer = 0 To poses.Length - 1
                Dim sourceAt As Matrix4x4() = animation.Frames(k)
                Dim jointsAt(joints.Count - 1) As JointPose
                For j As Integer = 0 To joints.Count - 1
                    Dim parent As Integer = joints(j).Parent
                    Dim local As Matrix4x4 = restLocal(j)
                    Dim node As Integer = nodeFor(j)

                    If node >= 0 Then
                        If parent < 0 Then
                            ' Only root joints take the animation's translation; child joints keep
                            ' their rest offsets.
                            local = sourceAt(node)
                            local.Translation *= unitRatio
                        Else
                            Dim parentInverse As Matrix4x4
                            Dim oldScale As Vector3, oldTurn As Quaternion, oldMoved As Vector3

                            ' The reference frame is the animation node matched to the character's
                            ' parent, else the node's own parent in the animation, else identity.
                            ' Only the rotation is kept and the rest offset is reused, so bone
                            ' lengths stay the character's and the animation's scale is dropped.
                            ' If the inversion or decomposition fails, the joint keeps its rest
                            ' pose.
                            If Matrix4x4.Invert(If(nodeFor(parent) >= 0, sourceAt(nodeFor(parent)), If(animation.NodeParents(node) >= 0, sourceAt(animation.NodeParents(node)), Matrix4x4.Identity)), parentInverse) AndAlso Matrix4x4.Decompose(sourceAt(node) * parentInverse, oldScale, oldTurn, oldMoved) Then
                                local = Matrix4x4.CreateFromQuaternion(Quaternion.Normalize(oldTurn)) * Matrix4x4.CreateTranslation(restLocal(j).Translation)
                            End If
                        End If
                    End If

                    jointsAt(j) = JointPose.Of(local)
                Next
                poses(k) = jointsAt
            Next

            Return New RetargetedClip(animation.Name, animation.Duration, animation.FramesPerSecond, poses, fitted)
        End Function

        ''' <summary>The animation's moment at the beginning of a window, from how many times it cycles being counted there.</summary>
        Public Function ClipTime(strip As ClipStrip, clip As RetargetedClip, time As Single) As Single
            Return Moment(strip, clip, time, Nothing)
        End Function

        ''' <summary>The window's moment at a beginning, in the animation's time, from how many times it cycles being counted at it.</summary>
        Private Function Moment(strip As ClipStrip, clip As RetargetedClip, time As Single, ByRef cycles As Integer) As Single
            ' The clamp uses timeline time and the speed is applied after, so Length is measured
            ' on the timeline, not in the clip.
            Dim since As Single = Math.Clamp(time - strip.Start, 0.0F, strip.Length) * strip.Speed
            cycles = 0
            If strip.Repeats Then
                ' This floor keeps the division finite when the trim reaches or passes the clip's
                ' end.
                Dim beat As Single = MathF.Max(clip.Duration - strip.Trim, 0.001F)                 ' cycling starts again where the trim ends.
                Dim run As Single = MathF.Floor(since / beat)
                Dim inTime As Single = since - run * beat
                ' An exact multiple of the beat counts as the end of the previous cycle, not the
                ' start of the next. With beat 2 and since 4, run becomes 1 and inTime 2, so the
                ' window's last instant shows the clip's last frame.
                If since > 0.0F AndAlso inTime <= 0.0F Then run -= 1 : inTime = beat
                ' The cycle count is clamped before CInt so a huge count cannot overflow.
                cycles = CInt(MathF.Min(MathF.Max(run, 0.0F), 1000000.0F))
                Return Math.Clamp(strip.Trim + inTime, 0.0F, clip.Duration)
            End If
            Return Math.Clamp(strip.Trim + since, 0.0F, clip.Duration)
        End Function

        Private Function Flat(v As Vector3) As Vector3
            Return New Vector3(v.X, 0.0F, v.Z)     ' the height is the step's play, not distance over the ground.
        End Function

        Private Function Heading(turn As Quaternion, origin As Quaternion) As Single
            Dim corrected As Quaternion = turn * Quaternion.Inverse(origin)
            ' Only the Y and W components are read, which is exact only for a pure turn about Y.
            Dim yaw As Single = 2.0F * MathF.Atan2(corrected.Y, corrected.W)
            If yaw > MathF.PI Then yaw -= 2.0F * MathF.PI
            If yaw < -MathF.PI Then yaw += 2.0F * MathF.PI
            Return yaw     ' the quaternion holds half the angle; doubled it is the heading, kept within half a turn either way.
        End Function

        ''' <summary>The index of the joint meant for the ground, the root most joints pass under, or -1 were there nothing.</summary>
        Public Function GroundJoint(asset As MeshAsset) As Integer
            Dim joints As List(Of ImportedJoint) = asset.Imported.Joints
            Dim below(joints.Count - 1) As Integer
            For i As Integer = 0 To joints.Count - 1
                Dim j As Integer = i, steps As Integer = 0
                ' A parent index out of range ends the walk as if at a root. The step limit stops
                ' the walk on a parent cycle.
                Do While joints(j).Parent >= 0 AndAlso joints(j).Parent < joints.Count AndAlso steps < joints.Count
                    j = joints(j).Parent : steps += 1
                Loop
                below(j) += 1
            Next

            Dim rootIndex As Integer = -1
            For i As Integer = 0 To joints.Count - 1
                ' The root with the most joints under it wins, counting itself. On a tie the
                ' earlier index stays, and with no joints the result is -1.
                If joints(i).Parent < 0 Then If rootIndex < 0 OrElse below(i) > below(rootIndex) Then rootIndex = i
            Next
            Return rootIndex
        End Function

        ''' <summary>A window's joints at a time, carried to where its cycles have brought the character.</summary>
        Private Function SampleCarried(item As Played, time As Single, groundIndex As Integer, tops() As Integer) As JointPose()
            Dim cycles As Integer
            Dim jointsAt() As JointPose = item.Clip.Sample(Moment(item.Strip, item.Clip, time, cycles))
            If groundIndex < 0 OrElse groundIndex >= jointsAt.Length Then Return jointsAt

            Dim putting As Matrix4x4 = item.Putting(item.CycleStart(cycles))
            ' In place, the window is shifted so the ground joint stays horizontally on
            ' FirstPlace, while its height still plays.
            If item.Strip.InPlace Then putting = Matrix4x4.CreateTranslation(item.FirstPlace - Flat(jointsAt(groundIndex).Place)) * putting
            If putting.IsIdentity Then Return jointsAt

            For Each j As Integer In tops
                ' Only top joints are moved, because every other joint is relative to its parent
                ' and follows along.
                If j < jointsAt.Length Then jointsAt(j) = JointPose.Of(jointsAt(j).ToMatrix() * putting)
            Next
            Return jointsAt
        End Function

        ''' <summary>The standing the allotted window reaches the animation, at a beginning in its time.</summary>
        Private Function ReachedAt(item As Played, time As Single, groundIndex As Integer) As Ground
            Dim cycles As Integer
            Dim pose As JointPose = item.Clip.Sample(Moment(item.Strip, item.Clip, time, cycles))(groundIndex)
            Dim at As Ground = item.CycleStart(cycles)
            Dim spot As Vector3 = If(item.Strip.InPlace, item.FirstPlace, Flat(pose.Place))
            Return New Ground() With {.Turn = at.Turn + Heading(pose.Turn, item.FirstTurn),
                                      .Shift = Flat(Vector3.Transform(spot, item.Putting(at)))}
        End Function

        ''' <summary>The place of the ground joint in a window at a time, carried to where its cycles have brought the character.</summary>
        Private Function GroundCarried(item As Played, time As Single, groundIndex As Integer) As Vector3
            Dim cycles As Integer
            Dim pose As JointPose = item.Clip.SampleJoint(Moment(item.Strip, item.Clip, time, cycles), groundIndex)
            Dim putting As Matrix4x4 = item.Putting(item.CycleStart(cycles))
            If item.Strip.InPlace Then putting = Matrix4x4.CreateTranslation(item.FirstPlace - Flat(pose.Place)) * putting
            Return Vector3.Transform(pose.Place, putting)
        End Function

        ''' <summary>
        ''' Plays the windows of every animation mounted, for the character in the shape of the asset, at the time given.
        ''' </summary>
        Public Function PoseAt(asset As MeshAsset, clips() As AnimationClip, strips() As ClipStrip,
                              time As Single, ByRef joints() As JointPose) As Boolean
            Dim travel As Vector3
            Return PoseAt(asset, clips, strips, time, joints, travel)
        End Function

        ''' <summary>
        ''' Plays the windows of every animation mounted, for the character in the shape of the asset, at the time given, and
        ''' gives the travel of the ground joint from where the first window began.
        ''' </summary>
        Public Function PoseAt(asset As MeshAsset, clips() As AnimationClip, strips() As ClipStrip,
                              time As Single, ByRef joints() As JointPose, ByRef travel As Vector3) As Boolean
            travel = Vector3.Zero
            Dim prepared As Playback = Prepare(asset, clips, strips)
            If prepared Is Nothing Then Return False
            prepared.Pose(time, joints, travel)
            Return True
        End Function

        ''' <summary>
        ''' Prepares the playing of the animations mounted, for a character in the shape of the asset: the retargeting, the
        ''' placing of one window after the next, and the ground joint, made ready for any time given after.
        ''' </summary>
        ''' <returns>The playing prepared, or Nothing where there are no animations to play.</returns>
        Public Function Prepare(asset As MeshAsset, clips() As AnimationClip, strips() As ClipStrip) As Playback
            Dim groundIndex As Integer = GroundJoint(asset)
            Dim tops() As Integer = (From j As Integer In Enumerable.Range(0, asset.Imported.Joints.Count) Where asset.Imported.Joints(j).Parent < 0).ToArray()
            Dim loaded As New List(Of Played)
            ' Windows are prepared in start order because each Begin depends on the window before
            ' it. Strips with a bad clip index or a clip that fails to load are skipped without
            ' notice.
            For Each strip As ClipStrip In strips.OrderBy(Function(s) s.Start)
                If strip.Clip >= 0 AndAlso strip.Clip < clips.Length Then
                    Dim clip As RetargetedClip = TryLoad(asset, clips(strip.Clip).Source)
                    If clip IsNot Nothing Then
                        Dim item As New Played() With {.Strip = strip, .Clip = clip}
                        If groundIndex >= 0 Then
                            Dim onset As JointPose = clip.Sample(Math.Clamp(strip.Trim, 0.0F, clip.Duration))(groundIndex)
                            ' Travel and turn for one cycle are measured from the trim point to
                            ' the clip's end. In-place windows carry no travel.
                            Dim leaving As JointPose = clip.Sample(clip.Duration)(groundIndex)
                            item.FirstPlace = Flat(onset.Place)
                            item.FirstTurn = onset.Turn
                            item.RunTravel = If(strip.InPlace, Vector3.Zero, Flat(leaving.Place) - item.FirstPlace)
                            item.RunTurn = Heading(leaving.Turn, onset.Turn)
                            ' The first window begins on its own first place with no turn, which
                            ' makes its Putting the identity. Each later window begins wherever
                            ' the previous one stands at this strip's start, so motion carries on
                            ' across windows.
                            item.Begin = If(loaded.Count = 0, New Ground() With {.Shift = item.FirstPlace}, ReachedAt(loaded(loaded.Count - 1), strip.Start, groundIndex))
                        End If
                        loaded.Add(item)
                    End If
                End If
            Next
            ' Playback.Start reads the first item, so Nothing is returned rather than an empty
            ' playback.
            Return If(loaded.Count = 0, Nothing, New Playback(groundIndex, tops, loaded))
        End Function

        ''' <summary>
        ''' The playing of the animations mounted, prepared once so that posing the character again costs no new retargeting.
        ''' </summary>
        Public NotInheritable Class Playback

            Private ReadOnly _ground As Integer
            Private ReadOnly _tops() As Integer
            Private ReadOnly _loaded As List(Of Played)

            Friend Sub New(ground As Integer, tops() As Integer, loaded As List(Of Played))
                _ground = ground
                _tops = tops
                _loaded = loaded
            End Sub

            ''' <summary>The beginning of the first of the windows prepared, whence the playing is to begin.</summary>
            Public ReadOnly Property Start As Single
                Get
                    Return _loaded(0).Strip.Start
                End Get
            End Property

            ''' <summary>
            ''' The character's joints at a time, by the playing prepared, and in travel the shift of the ground joint from
            ''' where the first window began.
            ''' </summary>
            Public Sub Pose(time As Single, ByRef joints() As JointPose, ByRef travel As Vector3)
                travel = Numerics.Vector3.Zero
                ' A window covers [Start, End); at End itself it no longer plays.
                Dim under As List(Of Played) = _loaded.Where(Function(item) item.Strip.Start <= time AndAlso time < item.Strip.End).ToList()
                If under.Count = 0 Then
                    ' Between windows, the last window to end holds. Moment clamps to its length,
                    ' so it shows its final frame.
                    joints = SampleCarried(Held(time), time, _ground, _tops)
                Else
                    joints = SampleCarried(under(0), time, _ground, _tops)
                    For i As Integer = 1 To under.Count - 1
                        Dim item As Played = under(i)
                        ' Each overlapping window is blended over the result accumulated so far,
                        ' not only over its direct predecessor.
                        Dim weight As Single = Fade(under(i - 1), item, time)
                        Dim sampled As JointPose() = SampleCarried(item, time, _ground, _tops)
                        For j As Integer = 0 To joints.Length - 1 : joints(j) = JointPose.Blend(joints(j), sampled(j), weight) : Next
                    Next
                End If
                ' Travel is measured from the first window's first place, not from the origin.
                If _ground >= 0 AndAlso _ground < joints.Length Then travel = Flat(joints(_ground).Place) - _loaded(0).FirstPlace
            End Sub

            ''' <summary>The shift of the ground joint at a time from where the first window began.</summary>
            Public Function Travel(time As Single) As Vector3
                If _ground < 0 Then Return Vector3.Zero
                Dim spot As Vector3, previous As Played = Nothing
                For Each item As Played In _loaded
                    If item.Strip.Start <= time AndAlso time < item.Strip.End Then
                        Dim travelled As Vector3 = GroundCarried(item, time, _ground)
                        spot = If(previous Is Nothing, travelled, Vector3.Lerp(spot, travelled, Fade(previous, item, time)))
                        previous = item
                    End If
                Next
                If previous Is Nothing Then spot = GroundCarried(Held(time), time, _ground)
                Return Flat(spot) - _loaded(0).FirstPlace
            End Function

            ''' <summary>The window that most recently ended by this time, where the character holds while no window is sounding; the first window if none has ended.</summary>
            Private Function Held(time As Single) As Played
                Dim latest As Played = Nothing
                For Each item As Played In _loaded
                    ' Using >= means that among windows ending together, the later one in start
                    ' order is held.
                    If item.Strip.End <= time AndAlso (latest Is Nothing OrElse item.Strip.End >= latest.Strip.End) Then latest = item
                Next
                Return If(latest, _loaded(0))
            End Function

            ''' <summary>The balance, at a time, of the earlier window fading into the later one that overlaps it.</summary>
            Private Shared Function Fade(earlier As Played, later As Played, time As Single) As Single
                Dim overlap As Single = earlier.Strip.End - later.Strip.Start
                ' Without overlap the later window takes over fully. Example: an earlier window
                ' ends at 5 and a later one starts at 4; at 4.5 the weight is 0.5.
                If overlap <= 0.0F Then Return 1.0F
                Return Math.Clamp((time - later.Strip.Start) / overlap, 0.0F, 1.0F)
            End Function

        End Class

        ''' <summary>
        ''' A turning and shifting of the ground on which a window's motion is placed.
        ''' </summary>
        Friend Structure Ground
            Public Turn As Single
            Public Shift As Vector3
            Public Function ToMatrix() As Matrix4x4
                ' The turn is applied before the shift, so the shift is not rotated.
                Return Matrix4x4.CreateRotationY(Turn) * Matrix4x4.CreateTranslation(Shift)
            End Function
        End Structure

        ''' <summary>
        ''' A window mounted with the animation it plays: its opening place and heading, the travel and turn that come with
        ''' each cycle, and the ground it begins on.
        ''' </summary>
        Friend NotInheritable Class Played
            Public Strip As ClipStrip
            Public Clip As RetargetedClip
            Public FirstPlace As Vector3
            Public FirstTurn As Quaternion
            Public RunTravel As Vector3
            Public RunTurn As Single
            Public Begin As Ground

            ''' <summary>Where a cycle of the window begins: each passed cycle moves the ground on by its travel and turn.</summary>
            Public Function CycleStart(cycles As Integer) As Ground
                Dim at As Ground = Begin
                If cycles <= 0 Then Return at
                ' With no turn per cycle, the travel adds up in closed form. With a turn, it is
                ' added cycle by cycle, and only the first 100000 cycles move the ground.
                If Math.Abs(RunTurn) < 0.000001F Then
                    at.Shift += Vector3.Transform(RunTravel, Matrix4x4.CreateRotationY(at.Turn)) * cycles
                    Return at
                End If

                For i As Integer = 1 To Math.Min(cycles, 100000)
                    at.Shift += Vector3.Transform(RunTravel, Matrix4x4.CreateRotationY(at.Turn))
                    at.Turn += RunTurn
                Next
                Return at
            End Function

            ''' <summary>
            ''' The placing of a window from the place the animation first takes the ground, to the ground given.
            ''' </summary>
            Public Function Putting(at As Ground) As Matrix4x4
                ' This moves the first place to the origin, turns about Y, then shifts onto the
                ' ground. With Shift equal to FirstPlace and no turn, it is the identity.
                Return Matrix4x4.CreateTranslation(-FirstPlace) * Matrix4x4.CreateRotationY(at.Turn) * Matrix4x4.CreateTranslation(at.Shift)
            End Function
        End Class

    End Module

End Namespace
