' Moves a point by a blend of per-bone ToRest matrices, weighting each bone by how near the point
' lies to it. The constructor checks bone count and parent order, and works out each bone's joint
' plane in Head/Tail space and in the space ToRest maps into. It also turns each ToRest into a
' dual quaternion when it is only rotation plus translation, and sets Rate from the mean bone
' length. Warp scores the bones, penalises leading bones through Mismatched, then blends the
' leader with its parent and children.
Imports System.Numerics
Imports System.Runtime.CompilerServices
Imports BradeZo.BradeZo.Utils.Math

Namespace Core.Scene.SceneGraph

    ''' <summary>
    ''' <para>
    ''' A <c>surface</c> wrapped to its character's <c>bones</c>.
    ''' </para>
    ''' <para>
    ''' Where every bone that serves a place is rigid, the bones are blended as dual quaternions.
    ''' </para>
    ''' </summary>
    Public NotInheritable Class SkinBinding

        Private ReadOnly _bones As SkinBone()

        ''' <summary>
        ''' Also sets the size of the thread-static scratch arrays and keeps each bone's bit inside
        ''' Warp's 64-bit taken mask.
        ''' </summary>
        Public Const MaxBones As Integer = 32

        ''' <summary>
        ''' The Hamilton product a·b, written out by components; SetDual and Warp use it to build
        ''' and read the translation part of a dual quaternion.
        ''' </summary>
        Private Shared Function Times(a As Quaternion, b As Quaternion) As Quaternion
            Return New Quaternion(a.W * b.X + a.X * b.W + a.Y * b.Z - a.Z * b.Y, a.W * b.Y - a.X * b.Z + a.Y * b.W + a.Z * b.X, a.W * b.Z + a.X * b.Y - a.Y * b.X + a.Z * b.W, a.W * b.W - a.X * b.X - a.Y * b.Y - a.Z * b.Z)
        End Function

        ''' <summary>A bone meets the bone it hangs from and the bones that hang from it.</summary>
        Private Function Meets(bone As Integer, other As Integer) As Boolean
            ' Roots have a negative Parent that no index equals, so a root meets only itself and
            ' its children.
            Return other = bone OrElse other = _bones(bone).Parent OrElse _bones(other).Parent = bone
        End Function

        ''' <remarks>The hull widths it reads are set aside so a thread at a time never breaks.</remarks>
        <ThreadStatic>
        Private Shared _restBeyond As Single()

        ''' <summary>
        ''' Carries the point into rest space with bone's ToRest and scores every bone there. It
        ''' returns, times Rate, how far the best bone that does not meet bone outscores the best
        ''' one that does, or zero when a neighbour fits at least as well.
        ''' </summary>
        Private Function Mismatched(bone As Integer, point As Vector3) As Single
            If _restBeyond Is Nothing Then _restBeyond = New Single(SkinBinding.MaxBones - 1) {}
            Dim beyond = _restBeyond
            Dim local = Vector3.Transform(point, _bones(bone).ToRest)
            For index As Integer = 0 To _bones.Length - 1
                Dim parent = _bones(index).Parent
                If parent < 0 Then
                    beyond(index) = 0
                Else
                    ' d is the signed distance past the child's RestHead along its RestPlane. A
                    ' point behind the plane charges the child, and one in front charges the
                    ' parent, which keeps the largest charge from any of its children.
                    Dim d = Vector3.Dot(local - _bones(index).RestHead, _bones(index).RestPlane)
                    beyond(index) = Math.Max(-d, 0)
                    beyond(parent) = Math.Max(beyond(parent), d)
                End If
            Next
            Dim expected As Single = -1.0E+30F
            Dim unexpected As Single = -1.0E+30F
            For index As Integer = 0 To _bones.Length - 1
                Dim axis = _bones(index).RestTail - _bones(index).RestHead
                Dim v = local - _bones(index).RestHead
                Dim span = axis.LengthSquared()
                Dim alongBone As Single = If(span < 0.000000000001F, 0, Math.Clamp(Vector3.Dot(v, axis) / span, 0, 1))
                Dim score = -(beyond(index) + Vector3.Distance(v, axis * alongBone))
                If Meets(bone, index) Then expected = Math.Max(expected, score) Else unexpected = Math.Max(unexpected, score)
            Next
            ' Example: with Rate 36.8, a best neighbour score of -0.1 and a best other score of
            ' -0.05 give 0.05 × 36.8 = 1.84.
            Return Math.Max(0, unexpected - expected) * Rate
        End Function

        ''' <summary>
        ''' The bone stays non-rigid, with an identity real part and a zero dual, unless ToRest
        ''' decomposes with every scale within 0.001 of 1.
        ''' </summary>
        Private Shared Sub SetDual(ByRef bone As SkinBone)
            bone.Rigid = False
            bone.Real = Quaternion.Identity
            bone.Dual = New Quaternion(0, 0, 0, 0)

            Dim scaleV As Vector3, turn As Quaternion, translation As Vector3
            If Not Matrix4x4.Decompose(bone.ToRest, scaleV, turn, translation) OrElse
               Math.Abs(scaleV.X - 1) > 0.001F OrElse Math.Abs(scaleV.Y - 1) > 0.001F OrElse Math.Abs(scaleV.Z - 1) > 0.001F Then
                Return
            End If

            ' Rebuilding rotation-then-translation and subtracting catches any shear that
            ' Decompose let through; only the 3×3 part is compared.
            Dim leftover = Matrix4x4.CreateFromQuaternion(turn) * Matrix4x4.CreateTranslation(translation) - bone.ToRest
            For Each entry In {leftover.M11, leftover.M12, leftover.M13, leftover.M21, leftover.M22, leftover.M23, leftover.M31, leftover.M32, leftover.M33}
                If Math.Abs(entry) > 0.001F Then Return
            Next
            turn = Quaternion.Normalize(turn)
            bone.Real = turn
            Dim pull = Times(New Quaternion(translation.X, translation.Y, translation.Z, 0), turn)
            ' The dual part is half of translation times rotation, the usual dual quaternion form;
            ' Warp reads it back as 2·dual·conj(real).
            bone.Dual = New Quaternion(pull.X * 0.5F, pull.Y * 0.5F, pull.Z * 0.5F, pull.W * 0.5F)
            bone.Rigid = True
        End Sub

        Public Sub New(bones As IEnumerable(Of SkinBone), sharpness As Single)
            _bones = bones.ToArray()
            If _bones.Length = 0 OrElse _bones.Length > SkinBinding.MaxBones Then Throw New ArgumentOutOfRangeException(NameOf(bones))
            _Sharpness = Math.Clamp(sharpness, SkinBinding.MinSharpness, SkinBinding.MaxSharpness)

            Dim reach As Single = 0
            Dim counted = 0
            For index As Integer = 0 To _bones.Length - 1
                SetDual(_bones(index))

                Dim length = (_bones(index).Tail - _bones(index).Head).Length()
                If length > 0.000001F Then reach += length : counted += 1

                Dim parent = _bones(index).Parent
                ' Parents must come before children: the beyond passes set a parent's own value
                ' before its children raise it, and a later parent would overwrite them.
                If parent >= index Then Throw New ArgumentException("A bone comes after the bone it hangs from.", NameOf(bones))
                If parent >= 0 Then
                    Dim axis = If(length > 0.000001F, (_bones(index).Tail - _bones(index).Head) / length, Vector3.Zero)
                    Dim axisP = _bones(parent).Tail - _bones(parent).Head
                    axisP = If(axisP.Length() > 0.000001F, Vector3.Normalize(axisP), Vector3.Zero)
                    Dim bisector = axis + axisP
                    If bisector.Length() < 0.001F Then bisector = axis
                    ' The normal is the normalised bisector of this bone's direction and its
                    ' parent's. When the two point opposite ways it falls back to the bone's own
                    ' direction, and to UnitY if that is zero too.
                    _bones(index).Plane = If(bisector.Length() < 0.001F, Vector3.UnitY, Vector3.Normalize(bisector))
                End If
            Next
            ' Example: Sharpness 4 and a mean length of 0.5 give Rate 36.8. A bone 0.125 further
            ' from the point than the leader then gets about 0.01 of the weight, since exp(-4.6) ≈
            ' 0.01.
            _Rate = 4.6F * Me.Sharpness / If(counted = 0, 1.0F, reach / counted)

            For index As Integer = 0 To _bones.Length - 1
                ' Each bone's own Head and Tail are mapped by its own ToRest, giving the
                ' rest-space segment that Mismatched measures.
                _bones(index).RestHead = Vector3.Transform(_bones(index).Head, _bones(index).ToRest)
                _bones(index).RestTail = Vector3.Transform(_bones(index).Tail, _bones(index).ToRest)
            Next
            For index As Integer = 0 To _bones.Length - 1
                Dim parent = _bones(index).Parent
                If parent < 0 Then _bones(index).RestPlane = Vector3.UnitY : Continue For
                Dim axis = _bones(index).RestTail - _bones(index).RestHead
                Dim axisP = _bones(parent).RestTail - _bones(parent).RestHead
                axis = If(axis.Length() > 0.000001F, Vector3.Normalize(axis), Vector3.Zero)
                axisP = If(axisP.Length() > 0.000001F, Vector3.Normalize(axisP), Vector3.Zero)
                Dim bisector = axis + axisP
                If bisector.Length() < 0.001F Then bisector = axis
                _bones(index).RestPlane = If(bisector.Length() < 0.001F, Vector3.UnitY, Vector3.Normalize(bisector))
            Next
        End Sub

        ''' <summary>
        ''' Per-thread scratch for Warp, sized MaxBones and made on each thread's first call.
        ''' </summary>
        <ThreadStatic>
        Private Shared _beyond As Single()
        <ThreadStatic>
        Private Shared _holds As Single()

        Public ReadOnly Property Bones As IReadOnlyList(Of SkinBone)
            Get
                Return _bones
            End Get
        End Property

        Public ReadOnly Property Sharpness As Single
        Public ReadOnly Property Rate As Single

        Public Const DefaultSharpness As Single = 4.0F
        Public Const MinSharpness As Single = 1.0F
        Public Const MaxSharpness As Single = 8.0F
        Public Const Margin As Single = 0.8F
        Public Const Squeeze As Single = 0.5F
        Public Const Handover As Single = 0.35F
        Public Const Mismatch As Single = 2.0F

        ''' <summary>
        ''' Returns the point moved by the blended ToRest of the leader, its parent and its
        ''' children. factor starts at Margin and only shrinks, as the blended offsets disagree or a
        ''' bone outside the group scores close to the leader.
        ''' </summary>
        Public Function Warp(point As Vector3, ByRef factor As Single) As Vector3
            If _beyond Is Nothing Then _beyond = New Single(SkinBinding.MaxBones - 1) {}
            If _holds Is Nothing Then _holds = New Single(SkinBinding.MaxBones - 1) {}

            Dim beyond = _beyond, holds = _holds, bones = _bones
            For index As Integer = 0 To bones.Length - 1
                Dim parent = bones(index).Parent
                If parent < 0 Then beyond(index) = 0 : Continue For
                ' The same beyond rule as Mismatched, but in Head/Tail space with the
                ' constructor's Plane.
                Dim d = Vector3.Dot(point - bones(index).Head, bones(index).Plane)
                beyond(index) = Math.Max(-d, 0)
                beyond(parent) = Math.Max(beyond(parent), d)
            Next
            For index As Integer = 0 To bones.Length - 1
                Dim bone = bones(index)
                Dim span = bone.Tail - bone.Head, v = point - bone.Head
                Dim spanLength = span.LengthSquared()
                Dim alongBone As Single = If(spanLength < 0.000000000001F, 0, Math.Clamp(Vector3.Dot(v, span) / spanLength, 0, 1))
                ' Example: a point 0.1 from a bone and not beyond it scores -3.68 with Rate 36.8.
                holds(index) = -(beyond(index) + Vector3.Distance(v, span * alongBone)) * Rate
            Next

            Dim topScore As Single = -1.0E+30F
            Dim leader = 0
            Dim taken As ULong = 0

            ' Each pass penalises the leader if it has not been penalised yet, or else its first
            ' unpenalised neighbour. It stops once the leader and all its neighbours are
            ' penalised. At most one bit per bone is set, so the extra pass ensures a final pass
            ' that only finds the leader again, leaving topScore and leader matched to the final
            ' scores.
            For pass As Integer = 0 To bones.Length
                topScore = -1.0E+30F
                For other As Integer = 0 To bones.Length - 1
                    If holds(other) > topScore Then topScore = holds(other) : leader = other
                Next

                Dim branch As Integer = -1
                If (taken And (CULng(1) << leader)) = 0 Then
                    branch = leader
                Else
                    For other As Integer = 0 To bones.Length - 1
                        If (taken And (CULng(1) << other)) = 0 AndAlso Meets(leader, other) Then branch = other : Exit For
                    Next
                End If
                If branch < 0 Then Exit For
                holds(branch) -= SkinBinding.Mismatch * Mismatched(branch, point)
                taken = taken Or (CULng(1) << branch)
            Next

            Dim where = Vector3.Zero
            Dim squaredOffsets As Single = 0
            Dim weight As Single = 0, best As Single = -1.0E+30F
            Dim real = New Quaternion(0, 0, 0, 0), sum = New Quaternion(0, 0, 0, 0)
            Dim rigid = True
            ' A root leader has a Parent below zero that no index equals, so its group is itself
            ' and its children.
            Dim runsTo = bones(leader).Parent
            Dim leaderTurn = bones(leader).Real

            For index As Integer = 0 To bones.Length - 1
                If index = leader OrElse index = runsTo OrElse bones(index).Parent = leader Then
                    ' topScore is the top score, so the leader's share is 1 and weight is never below
                    ' 1.
                    Dim share = MathF.Exp(holds(index) - topScore)
                    Dim lie = Vector3.Transform(point, bones(index).ToRest) - point
                    where += lie * share
                    squaredOffsets += lie.LengthSquared() * share
                    weight += share
                    rigid = rigid AndAlso bones(index).Rigid
                    ' q and -q turn alike, so quaternions facing away from the leader's are
                    ' flipped before summing, which keeps them from cancelling.
                    Dim face = If(Quaternion.Dot(bones(index).Real, leaderTurn) < 0, -share, share)
                    real += bones(index).Real * face
                    sum += bones(index).Dual * face
                Else
                    best = Math.Max(best, holds(index))
                End If
            Next
            ' straying is the weighted standard deviation of the offsets, the square root of the
            ' mean of squares minus the square of the mean, floored at zero against rounding.
            Dim centre = where / weight, turning = real.Length(), straying = MathF.Sqrt(Math.Max(squaredOffsets / weight - centre.LengthSquared(), 0))
            ' Example: Rate 36.8 and straying 0.05 give 0.8 / (1 + 0.5 × 36.8 × 0.05) ≈ 0.42,
            ' while offsets that all agree keep 0.8.
            factor = SkinBinding.Margin / (1 + SkinBinding.Squeeze * _Rate * straying)
            ' A gap of 0 between topScore and best scales factor by 0.35, a gap of 2.3 by 0.675,
            ' and 4.6 or more by 1. When the group holds every bone, best keeps its start value
            ' and this step is skipped.
            If best > -1.0E+29F Then factor = factor * (SkinBinding.Handover + (1 - SkinBinding.Handover) * Math.Clamp((topScore - best) / 4.6F, 0, 1))

            ' A non-rigid bone anywhere in the group, or quaternions that cancel, fall back to the
            ' weighted mean offset.
            If Not rigid OrElse turning < 0.000001F Then Return point + centre
            ' Dividing both parts by the real part's length normalises the dual quaternion, so
            ' real is a unit rotation for Vector3.Transform.
            real = real * (1 / turning)
            sum = sum * (1 / turning)
            Dim pull = Times(sum, Quaternion.Conjugate(real))
            Return Vector3.Transform(point, real) + New Vector3(pull.X, pull.Y, pull.Z) * 2
        End Function

        ''' <summary>A bone's turn and drift, as a benchmark or a test reads them.</summary>
        Public Shared Function DualOf(toRest As Matrix4x4, ByRef real As Quaternion, ByRef dual As Quaternion) As Boolean
            ' A throwaway bone carries the matrix through SetDual; when it is not rigid, real
            ' comes back as identity and dual as zero.
            Dim probe As New SkinBone() With {.ToRest = toRest}
            SetDual(probe)
            real = probe.Real
            dual = probe.Dual
            Return probe.Rigid
        End Function

        ''' <summary>A box that holds every place the rig can leave the surface.</summary>
        Public Function Bounds(rest As BoundingBox) As BoundingBox
            If Not rest.IsFinite Then Return rest
            Dim leaves = BoundingBox.Empty
            For Each bone In _bones
                Dim inverse As Matrix4x4
                ' Each inverse carries the rest box back into Head/Tail space, and one matrix that
                ' cannot be inverted gives up on a finite box.
                If Not Matrix4x4.Invert(bone.ToRest, inverse) Then Return BoundingBox.Unbounded
                leaves = BoundingBox.Union(leaves, BoundingBox.TransformAABB(rest, inverse))
            Next
            ' The union covers each bone's own image of the box, and Expanded is given a tenth of
            ' the union's diagonal length on top.
            Return leaves.Expanded(0.1F * leaves.Size.Length())
        End Function

    End Class

End Namespace
