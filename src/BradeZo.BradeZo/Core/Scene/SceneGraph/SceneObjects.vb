' Defines the shared eight-slot settings array for lights and cameras, finds a node's world matrix
' by searching the scene tree, and evaluates a compiled sweep's signed distance. ValidationError
' reads the same index constants that DefaultLight and DefaultCamera fill. GetWorldMatrix walks
' each root depth-first, composing each node's matrix with its parent's, and uses one visited set
' for all roots. CompiledSweep's Distance, Unpruned and Exact all run through Minimum, which
' orders and prunes segments and calls Piece for each one it keeps; Piece places the point in the
' swept cross-section and measures it against OutlineField or CustomProfile outlines.
Imports System.Numerics
Imports BradeZo.BradeZo.Utils.Math

Namespace Core.Scene.SceneGraph

    Public Module SceneObjects

        '''<summary>The number of settings that a light or
        ''' camera node holds.</summary>
        Public Const ValueCount As Integer = 8

        ''' <summary>
        ''' Light colour takes the three slots 1 to 3, so strength starts at 4.
        ''' </summary>
        Public Const LightKindAt As Integer = 0
        Public Const LightColourAt As Integer = 1
        Public Const LightStrengthAt As Integer = 4
        Public Const LightSizeAt As Integer = 5
        Public Const LightConeAt As Integer = 6
        Public Const LightSoftnessAt As Integer = 7

        Public Const CameraFovAt As Integer = 0
        Public Const CameraLensAt As Integer = 1
        Public Const CameraFocusAt As Integer = 2

        '''<summary>The initial settings of a freshly placed
        ''' light.</summary>
        Public Function DefaultLight(kind As LightKind) As Single()
            Dim values = New Single() {0.0F, 1.0F, 1.0F, 1.0F, 0.0F, 0.0F, 45.0F, 0.25F}

            ' The kind is stored as a float in the shared array; ValidationError accepts only
            ' whole values from 0 to 2.
            values(LightKindAt) = CSng(kind)
            ' Sun lights get strength 1.5 and size 3, other kinds get 10 and 0.1; cone 45 and
            ' softness 0.25 come from the template.
            values(LightStrengthAt) = If(kind = LightKind.Sun, 1.5F, 10.0F)
            values(LightSizeAt) = If(kind = LightKind.Sun, 3.0F, 0.1F)

            Return values
        End Function

        '''<summary>The initial settings of a freshly placed
        ''' camera.</summary>
        Public Function DefaultCamera() As Single()
            Return New Single() {50.0F, 0.0F, 5.0F, 0.0F, 0.0F, 0.0F, 0.0F, 0.0F}
        End Function

        '''<summary>The message that explains why the settings
        ''' are not admissible, or Nothing if they are.</summary>
        Public Function ValidationError(kind As SceneNode.SceneNodeKind, values As Single()) As String
            ' A missing array counts as admissible: Nothing is returned, not a message.
            If values Is Nothing Then
                Return Nothing
            End If

            ' This check applies to every node kind, so NaN or infinity is reported before any
            ' range test; kinds other than Light and Camera get only this check.
            If values.Length <> ValueCount OrElse values.Any(Function(value) Not Single.IsFinite(value)) Then
                Return "A light or camera has eight finite settings."
            End If

            If kind = SceneNode.SceneNodeKind.Light Then
                ' For example, 1.5 fails the Floor comparison and 3 fails the upper bound.
                If values(LightKindAt) < 0.0F OrElse values(LightKindAt) > 2.0F OrElse values(LightKindAt) <> MathF.Floor(values(LightKindAt)) Then
                    Return "Unknown kind of light."
                End If

                For component = LightColourAt To LightColourAt + 2
                    If values(component) < 0.0F OrElse values(component) > 1.0F Then Return "A light's colour runs from 0 to 1."
                Next

                If values(LightStrengthAt) < 0.0F OrElse values(LightStrengthAt) > 1000000.0F Then Return "A light's strength must be between 0 and one million."
                If values(LightSizeAt) < 0.0F OrElse values(LightSizeAt) > 1000.0F Then Return "A light's size must be between 0 and 1000."
                ' Cone and softness are checked for every light kind, so a sun also needs a cone
                ' between 1 and 179.
                If values(LightConeAt) < 1.0F OrElse values(LightConeAt) > 179.0F Then Return "A spot's cone must be between 1 and 179 degrees."
                If values(LightSoftnessAt) < 0.0F OrElse values(LightSoftnessAt) > 1.0F Then Return "A spot's softness runs from 0 to 1."

            ElseIf kind = SceneNode.SceneNodeKind.Camera Then
                If values(CameraFovAt) < 1.0F OrElse values(CameraFovAt) > 170.0F Then Return "A camera's field of view must be between 1 and 170 degrees."
                If values(CameraLensAt) < 0.0F OrElse values(CameraLensAt) > 1000.0F Then Return "A camera's lens radius must be between 0 and 1000."
                If values(CameraFocusAt) < 0.0F OrElse values(CameraFocusAt) > 100000.0F Then Return "A camera's focus distance must be between 0 and 100000."
            End If

            Return Nothing
        End Function

    End Module

    Public Module SceneTransforms

        ''' <summary>
        ''' Returns the matrix from the first root whose tree reaches target; throws
        ''' ArgumentException when no root does.
        ''' </summary>
        Public Function GetWorldMatrix(roots As IEnumerable(Of SceneNode), target As SceneNode) As Matrix4x4
            Dim world As Matrix4x4 = Nothing

            If target Is Nothing Then
                Throw New ArgumentNullException(NameOf(target))
            End If

            ' One set serves every root, so a node reachable twice, even from different roots,
            ' throws if the search meets it again before finding target.
            Dim visited = New HashSet(Of SceneNode)

            For Each root In roots
                If FindWorld(root, target, Matrix4x4.Identity, visited, 0, world) Then
                    Return world
                End If
            Next

            Throw New ArgumentException("The node does not belong to this scene.", NameOf(target))
        End Function

        ''' <summary>
        ''' Depth-first search: True means target was found and result holds its world matrix; False
        ''' means target is not under node.
        ''' </summary>
        Private Function FindWorld(node As SceneNode, target As SceneNode, parent As Matrix4x4, visited As HashSet(Of SceneNode), depth As Integer, ByRef result As Matrix4x4) As Boolean
            ' Any topology error aborts the whole search: a Nothing child, a node below depth 32
            ' (the root is depth 0, so at most 33 levels), or a repeated node.
            If node Is Nothing OrElse depth > 32 OrElse Not visited.Add(node) Then
                Throw New SceneCompilationException(node, "Invalid scene topology.")
            End If

            ' With System.Numerics row-vector matrices, local * parent applies the node's own
            ' transform before its parent's.
            Dim world = node.Transform.ToMatrix() * parent

            If node Is target Then
                result = world
                Return True
            End If

            For Each child In node.Children
                If FindWorld(child, target, world, visited, depth + 1, result) Then
                    Return True
                End If
            Next

            Return False
        End Function

    End Module

    Public NotInheritable Class CompiledSweep

        '''<summary>The first profile of the sweep.</summary>
        Public ReadOnly Profile As Single()
        Public ReadOnly Sections As Single()()
        Public ReadOnly Segments As SweepSegment()
        Public ReadOnly Bounds As BoundingBox
        Public ReadOnly Fields As OutlineField()
        ''' <summary>
        ''' Index of an outline subtracted as a hole; Piece tests Inner &gt; 0, so 0 and the default
        ''' -1 both mean no hole.
        ''' </summary>
        Public ReadOnly Inner As Integer

        Friend Sub New(sections As Single()(), segments As SweepSegment(), bounds As BoundingBox, Optional inner As Integer = -1)
            Profile = sections(0)
            Me.Sections = sections
            Me.Segments = segments
            Me.Bounds = bounds
            Me.Inner = inner
            ' One field per section, so Fields and Sections share indices; sections must be
            ' non-empty because slot 0 becomes Profile.
            Fields = sections.Select(Function(outline) New OutlineField(outline)).ToArray
        End Sub

        Public Function Distance(point As Vector3, Optional reach As Single = 0.0F) As Single

            Return Minimum(point, True, reach:=reach)

        End Function

        Friend Function Unpruned(point As Vector3) As Single

            Return Minimum(point, False)

        End Function

        Friend Function Exact(point As Vector3) As Single

            Return Minimum(point, True, exactly:=True)

        End Function

        ''' <summary>
        ''' Minimum over segments of each piece distance clipped by end planes; with no segments the
        ''' result is positive infinity.
        ''' </summary>
        Private Function Minimum(point As Vector3, prune As Boolean, Optional exactly As Boolean = False, Optional reach As Single = 0.0F) As Single

            Dim index = 0
            Dim lowest = Single.PositiveInfinity

            ' The segment with the closest bounding capsule is found so it can be evaluated first
            ' and lower nearest early, which lets more segments be pruned.
            If Segments.Length > 1 Then
                For segmentIndex = 0 To Segments.Length - 1
                    Dim capsuleDistance = AxisDistance(Segments(segmentIndex), point - Segments(segmentIndex).Start) - Segments(segmentIndex).BoundRadius

                    If capsuleDistance < lowest Then
                        lowest = capsuleDistance
                        index = segmentIndex
                    End If
                Next

            End If

            Dim nearest = Single.PositiveInfinity
            For segment_index = 0 To Segments.Length - 1
                ' The closest segment comes first, then the rest in order without repeats; with
                ' four segments and index 2, segment_index 0, 1, 2, 3 map to regions 2, 0, 1, 3.
                Dim region = If(segment_index = 0, index, If(segment_index <= index, segment_index - 1, segment_index))
                Dim segment As SweepSegment = Segments(region)
                Dim local = point - segment.Start
                Dim before = Vector3.Dot(local, segment.StartPlane)
                Dim after = -Vector3.Dot(local - (segment.Tangent * segment.Length), segment.EndPlane)
                Dim outside = Single.NegativeInfinity

                ' The first segment always caps at its start plane and the last at its end plane;
                ' interior planes clip only points beyond them.
                If region = 0 OrElse before < 0.0F Then
                    outside = MathF.Max(outside, -before)
                End If

                If region = Segments.Length - 1 OrElse after < 0.0F Then
                    outside = MathF.Max(outside, -after)
                End If

                ' A segment is skipped only when a lower bound for its value already exceeds
                ' nearest; outside is one such bound because the final value is at least outside.
                If prune Then

                    If outside > nearest Then
                        Continue For
                    End If

                    Dim capsuleDistance = AxisDistance(segment, local) - segment.BoundRadius
                    ' Positive capsule distances are scaled by 0.70710678 and then divided by
                    ' DistanceCorrection before the comparison.
                    Dim scaledDistance = If(capsuleDistance > 0.0F, capsuleDistance * 0.70710678F, capsuleDistance)
                    Dim lowerBound = scaledDistance / segment.DistanceCorrection

                    If lowerBound > nearest Then
                        Continue For
                    End If

                End If

                nearest = MathF.Min(nearest, MathF.Max(Piece(segment, local, before, after, exactly, reach), outside))
            Next

            Return nearest

        End Function

        ''' <summary>
        ''' Distance from q, taken relative to the segment start, to the straight axis; for Tangent
        ''' (1,0,0), Length 2 and q (3,1,0), the projection clamps to 2 and the result is the square
        ''' root of 2.
        ''' </summary>
        Private Shared Function AxisDistance(segment As SweepSegment, q As Vector3) As Single

            Return (q - (segment.Tangent * Math.Clamp(Vector3.Dot(q, segment.Tangent), 0.0F, segment.Length))).Length()

        End Function

        ''' <summary>
        ''' Rotates n by the rotation taking unit vector a onto b without trig; for a (1,0,0), b
        ''' (0,1,0) and n equal to a, axis is (0,0,1), cosine 0, and the result is (0,1,0).
        ''' </summary>
        Private Shared Function Turn(n As Vector3, a As Vector3, b As Vector3) As Vector3

            Dim axis = Vector3.Cross(a, b)
            Dim cosine = Vector3.Dot(a, b)

            Return (n * cosine) + Vector3.Cross(axis, n) + (axis * (Vector3.Dot(axis, n) / (1.0F + cosine)))

        End Function

        ''' <summary>
        ''' Finds the curve parameter whose cross-section plane holds q, builds a twisted frame
        ''' there, and measures q in profile units against one or two outlines, returning world
        ''' units.
        ''' </summary>
        Private Function Piece(segment As SweepSegment, q As Vector3, before As Single, after As Single, Optional exactly As Boolean = False, Optional reach As Single = 0.0F) As Single

            Dim startDirection = segment.StartDirection
            Dim endDirection = segment.EndDirection
            Dim length = segment.Length
            ' Starts from the point's fraction between the planes: before 3 and after 1 give t =
            ' 0.75; a near-zero sum gives 1 if before is positive, else 0.
            Dim t = If(before + after > 0.000000001F, Math.Clamp(before / (before + after), 0.0F, 1.0F), If(before > 0.0F, 1.0F, 0.0F))
            Dim centre As Vector3 = Nothing
            Dim shape_tangent As Vector3 = Nothing
            Dim twist = Single.NaN

            For refinement = 0 To 2
                Dim squared = t * t
                Dim cube = squared * t

                ' Cubic Hermite centre curve from the segment start to Tangent * length, leaving
                ' along startDirection and arriving along endDirection.
                centre = (segment.Tangent * ((3.0F * squared) - (2.0F * cube))) + (startDirection * (cube - (2.0F * squared) + t)) + (endDirection * (cube - squared))
                centre = centre * length
                shape_tangent = Vector3.Normalize(Vector3.Lerp(startDirection, endDirection, t))

                ' The third pass only recomputes centre and shape_tangent at the final t, so two
                ' update steps are taken.
                If refinement = 2 Then
                    Exit For
                End If

                Dim centreDerivative = (segment.Tangent * ((6.0F * t) - (6.0F * squared)) + (startDirection * ((3.0F * squared) - (4.0F * t) + 1.0F)) + (endDirection * ((3.0F * squared) - (2.0F * t)))) * length
                ' speed is the negative t-derivative of (q - centre)·shape_tangent, with
                ' endDirection - startDirection standing for the change in the blend, so the
                ' update is a Newton step toward putting q in the section plane.
                Dim speed = Vector3.Dot(centreDerivative, shape_tangent) - Vector3.Dot(q - centre, endDirection - startDirection)

                ' Flooring the divisor at a quarter of length bounds each step.
                t = Math.Clamp(t + (Vector3.Dot(q - centre, shape_tangent) / MathF.Max(speed, 0.25F * length)), 0.0F, 1.0F)
            Next

            ' Turn carries the segment Normal from Tangent to each end direction, and the two
            ' results are blended at t.
            Dim frameNormal = Vector3.Lerp(Turn(segment.Normal, segment.Tangent, startDirection), Turn(segment.Normal, segment.Tangent, endDirection), t)

            ' A blend of two unit vectors is shorter and may tilt off the tangent, so frameNormal is
            ' projected and renormalised.
            frameNormal = Vector3.Normalize(frameNormal - (shape_tangent * Vector3.Dot(frameNormal, shape_tangent)))
            ' Twist is interpolated in t and rotates the normal about shape_tangent; zero twist
            ' skips the trig.
            twist = segment.StartTwist + ((segment.EndTwist - segment.StartTwist) * t)
            If twist <> 0.0F Then
                frameNormal = (frameNormal * MathF.Cos(twist)) + (Vector3.Cross(shape_tangent, frameNormal) * MathF.Sin(twist))
            End If

            Dim local = q - centre
            Dim scale = segment.StartScale + ((segment.EndScale - segment.StartScale) * t)
            ' Components along the frame normal and binormal, divided by scale so outlines are
            ' measured at unit size.
            Dim plane = New Vector2(Vector3.Dot(local, frameNormal), Vector3.Dot(local, Vector3.Cross(shape_tangent, frameNormal))) / scale
            Dim correction = segment.StartCorrection + ((segment.EndCorrection - segment.StartCorrection) * t)
            ' reach is converted into profile units with the same correction and scale that the
            ' last line undoes.
            Dim window = If(reach > 0.0F, (reach * correction) / scale, 0.0F)
            Dim base = If(exactly, CustomProfile.Distance(plane, Sections(segment.FromSection), Single.NaN), Fields(segment.FromSection).Distance(plane, Sections(segment.FromSection), window))
            Dim result = base

            If segment.ToSection <> segment.FromSection Then
                Dim morph = segment.StartBlend + ((segment.EndBlend - segment.StartBlend) * t)

                If exactly Then
                    result = base + ((CustomProfile.Distance(plane, Sections(segment.ToSection), Single.NaN) - base) * morph)
                Else
                    Dim base_min As Single = Nothing
                    Dim base_max As Single = Nothing
                    Dim target_min As Single = Nothing
                    Dim target_max As Single = Nothing
                    Dim margin = 2.0F * MathF.Max(Fields(segment.FromSection).Cell, Fields(segment.ToSection).Cell)

                    Fields(segment.FromSection).Range(plane, Sections(segment.FromSection), base_min, base_max, window)
                    Fields(segment.ToSection).Range(plane, Sections(segment.ToSection), target_min, target_max, window)

                    Dim outer_min = base_min + ((target_min - base_min) * morph)
                    Dim inner_max = base_max + ((target_max - base_max) * morph)

                    ' A NaN upper bound becomes positive infinity, which rules out the inside
                    ' shortcut.
                    If Single.IsNaN(inner_max) Then inner_max = Single.PositiveInfinity
                    margin = MathF.Max(margin, window)

                    ' Points clearly outside take the blended lower bound and points clearly
                    ' inside take the blended upper bound; only points near the surface pay for
                    ' two exact CustomProfile distances.
                    If outer_min > margin Then
                        result = outer_min
                    ElseIf inner_max < -margin Then
                        result = inner_max
                    Else
                        base = CustomProfile.Distance(plane, Sections(segment.FromSection), Single.NaN)
                        result = base + ((CustomProfile.Distance(plane, Sections(segment.ToSection), Single.NaN) - base) * morph)
                    End If
                End If
            End If

            If Inner > 0 Then
                Dim aperture = If(exactly, CustomProfile.Distance(plane, Sections(Inner), Single.NaN), Fields(Inner).Distance(plane, Sections(Inner), window))
                ' Subtracts the hole: the result is at least the negated distance to the Inner
                ' outline at the same plane coordinates.
                result = MathF.Max(result, -aperture)
            End If

            Return result * scale / correction

        End Function

    End Class

End Namespace
