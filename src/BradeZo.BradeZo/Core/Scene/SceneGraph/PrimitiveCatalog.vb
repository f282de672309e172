' Holds the parameter layout for each primitive kind and checks a node's parameter array against
' it. Labels gives the display name for each slot in index order, and Defaults gives starting
' values in that same order; the two are matched by position, so a slot added to one must be added
' to the other at the same index. The kind predicates classify primitives by enum range, parity or
' explicit list. ValidationError sends sweep, text and custom kinds to their own validators, uses
' the Labels length as the expected parameter count for everything else, and then applies general
' checks followed by geometry checks for each kind.
Namespace Core.Scene.SceneGraph

''' <summary>
''' Holds only shared members; the private constructor below means no instance can be created.
''' </summary>
Public NotInheritable Class PrimitiveCatalog
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Returns the slot names for a kind in the order its parameter array is read, or an empty
    ''' array for any kind without a case here. ValidationError treats an empty result as an
    ''' unsupported kind and uses the length of a non-empty result as the required parameter count.
    ''' </summary>
    Public Shared Function Labels(ByVal kind As SceneNode.PrimitiveType) As String()
        Select Case kind
            Case SceneNode.PrimitiveType.RoundBox
                Return {"Half X", "Half Y", "Half Z", "Round radius"}
            Case SceneNode.PrimitiveType.BoxFrame
                Return {"Half X", "Half Y", "Half Z", "Edge thickness"}
            Case SceneNode.PrimitiveType.CappedTorus
                Return {"Aperture radians", "Major radius", "Minor radius"}
            Case SceneNode.PrimitiveType.Link
                Return {"Straight half length", "Major radius", "Minor radius"}
            Case SceneNode.PrimitiveType.HexPrism
                Return {"Hex radius", "Half depth"}
            ' Both kinds share a single-slot layout, so a node of either kind carries exactly one
            ' parameter.
            Case SceneNode.PrimitiveType.Octahedron, SceneNode.PrimitiveType.Pyramid
                Return {"Size"}
            Case SceneNode.PrimitiveType.RoundedCylinder
                Return {"Radius", "Round radius", "Half height"}
            ' Both cone kinds put half height at index 0; ValidationError doubles that slot to get
            ' the RoundCone full height.
            Case SceneNode.PrimitiveType.CappedCone, SceneNode.PrimitiveType.RoundCone
                Return {"Half height", "Bottom radius", "Top radius"}
            Case SceneNode.PrimitiveType.CutSphere
                Return {"Radius", "Cut height"}
            Case SceneNode.PrimitiveType.CutHollowSphere
                Return {"Radius", "Cut height", "Thickness"}
            Case SceneNode.PrimitiveType.SolidAngle
                Return {"Aperture radians", "Radius"}
            Case SceneNode.PrimitiveType.EllipsoidBound
                Return {"Radius X", "Radius Y", "Radius Z"}
            Case SceneNode.PrimitiveType.TriPrismBound
                Return {"Triangle size", "Half depth"}
            Case SceneNode.PrimitiveType.HollowCylinder
                Return {"Inner radius", "Outer radius", "Half height"}
            Case SceneNode.PrimitiveType.DeathStar
                Return {"Outer radius", "Cavity radius", "Center separation"}
            Case SceneNode.PrimitiveType.Rhombus
                Return {"Diagonal X", "Diagonal Z", "Half height", "Corner radius"}
            ' From here on, each extruded profile kind ends with "Half depth", and its revolved
            ' counterpart keeps the same leading slots but ends with "Axis offset". The revolved
            ' checks in ValidationError compare that last slot against the profile's extent.
            Case SceneNode.PrimitiveType.ExtrudedCircle
                Return {"Circle radius", "Half depth"}
            Case SceneNode.PrimitiveType.RevolvedCircle
                Return {"Circle radius", "Axis offset"}
            Case SceneNode.PrimitiveType.ExtrudedBox
                Return {"Half width", "Half height", "Half depth"}
            Case SceneNode.PrimitiveType.RevolvedBox
                Return {"Half width", "Half height", "Axis offset"}
            Case SceneNode.PrimitiveType.ExtrudedRoundBox
                Return {"Half width", "Half height", "Corner radius", "Half depth"}
            Case SceneNode.PrimitiveType.RevolvedRoundBox
                Return {"Half width", "Half height", "Corner radius", "Axis offset"}
            Case SceneNode.PrimitiveType.ExtrudedTriangle
                Return {"Triangle radius", "Half depth"}
            Case SceneNode.PrimitiveType.RevolvedTriangle
                Return {"Triangle radius", "Axis offset"}
            Case SceneNode.PrimitiveType.ExtrudedHexagon
                Return {"Hex radius", "Half depth"}
            Case SceneNode.PrimitiveType.RevolvedHexagon
                Return {"Hex radius", "Axis offset"}
            Case SceneNode.PrimitiveType.ExtrudedTrapezoid
                Return {"Bottom half width", "Top half width", "Half height", "Half depth"}
            Case SceneNode.PrimitiveType.RevolvedTrapezoid
                Return {"Bottom half width", "Top half width", "Half height", "Axis offset"}
            Case SceneNode.PrimitiveType.ExtrudedChamferBox
                Return {"Half width", "Half height", "Chamfer", "Half depth"}
            Case SceneNode.PrimitiveType.RevolvedChamferBox
                Return {"Half width", "Half height", "Chamfer", "Axis offset"}
            Case SceneNode.PrimitiveType.ExtrudedIsoscelesTriangle
                Return {"Half width", "Height", "Half depth"}
            Case SceneNode.PrimitiveType.RevolvedIsoscelesTriangle
                Return {"Half width", "Height", "Axis offset"}
            Case SceneNode.PrimitiveType.ExtrudedPentagon, SceneNode.PrimitiveType.ExtrudedOctagon
                Return {"Radius", "Half depth"}
            Case SceneNode.PrimitiveType.RevolvedPentagon, SceneNode.PrimitiveType.RevolvedOctagon
                Return {"Radius", "Axis offset"}
            Case SceneNode.PrimitiveType.ExtrudedPie
                Return {"Aperture radians", "Radius", "Half depth"}
            Case SceneNode.PrimitiveType.RevolvedPie
                Return {"Aperture radians", "Radius", "Axis offset"}
            Case SceneNode.PrimitiveType.ExtrudedCutDisk
                Return {"Radius", "Cut height", "Half depth"}
            Case SceneNode.PrimitiveType.RevolvedCutDisk
                Return {"Radius", "Cut height", "Axis offset"}
            Case SceneNode.PrimitiveType.ExtrudedArc
                Return {"Aperture radians", "Major radius", "Tube radius", "Half depth"}
            Case SceneNode.PrimitiveType.RevolvedArc
                Return {"Aperture radians", "Major radius", "Tube radius", "Axis offset"}
            Case SceneNode.PrimitiveType.ExtrudedRoundedX
                Return {"Width", "Round radius", "Half depth"}
            Case SceneNode.PrimitiveType.RevolvedRoundedX
                Return {"Width", "Round radius", "Axis offset"}
            ' The heart profile has no size slot, so its only parameter is the depth or the axis
            ' offset; this is why the revolved heart check below uses a fixed threshold.
            Case SceneNode.PrimitiveType.ExtrudedHeart
                Return {"Half depth"}
            Case SceneNode.PrimitiveType.RevolvedHeart
                Return {"Axis offset"}
            Case SceneNode.PrimitiveType.ExtrudedRhombus
                Return {"Diagonal X", "Diagonal Y", "Half depth"}
            Case SceneNode.PrimitiveType.RevolvedRhombus
                Return {"Diagonal X", "Diagonal Y", "Axis offset"}
            Case SceneNode.PrimitiveType.ExtrudedHexagram
                Return {"Radius", "Half depth"}
            Case SceneNode.PrimitiveType.RevolvedHexagram
                Return {"Radius", "Axis offset"}
            Case SceneNode.PrimitiveType.ExtrudedVesica
                Return {"Half width", "Half height", "Half depth"}
            Case SceneNode.PrimitiveType.RevolvedVesica
                Return {"Half width", "Half height", "Axis offset"}
            Case SceneNode.PrimitiveType.ExtrudedMoon
                Return {"Center separation", "Outer radius", "Cavity radius", "Half depth"}
            Case SceneNode.PrimitiveType.RevolvedMoon
                Return {"Center separation", "Outer radius", "Cavity radius", "Axis offset"}
            Case SceneNode.PrimitiveType.ExtrudedParallelogram
                Return {"Half width", "Half height", "Skew", "Half depth"}
            Case SceneNode.PrimitiveType.RevolvedParallelogram
                Return {"Half width", "Half height", "Skew", "Axis offset"}
            Case SceneNode.PrimitiveType.ExtrudedUnevenCapsule
                Return {"Bottom radius", "Top radius", "Center separation", "Half depth"}
            Case SceneNode.PrimitiveType.RevolvedUnevenCapsule
                Return {"Bottom radius", "Top radius", "Center separation", "Axis offset"}
            Case SceneNode.PrimitiveType.ExtrudedPentagram
                Return {"Radius", "Half depth"}
            Case SceneNode.PrimitiveType.RevolvedPentagram
                Return {"Radius", "Axis offset"}
            Case SceneNode.PrimitiveType.ExtrudedTunnel
                Return {"Half width", "Wall height", "Half depth"}
            Case SceneNode.PrimitiveType.RevolvedTunnel
                Return {"Half width", "Wall height", "Axis offset"}
            ' An empty array here makes ValidationError return "Unsupported primitive type."
            ' unless the kind was already routed to another validator.
            Case Else
                Return Array.Empty(Of String)()
        End Select
    End Function

    ''' <summary>
    ''' Returns starting values laid out like Labels for the same kind. For example, RoundBox gives
    ''' half extents of 0.8 and a round radius of 0.2, which passes ValidationError's rule that the
    ''' round radius must not exceed the smallest half extent.
    ''' </summary>
    Public Shared Function Defaults(ByVal kind As SceneNode.PrimitiveType) As Single()
        Select Case kind
            ' Text defaults come from TextProfile, because Labels has no text case to size them
            ' against.
            Case SceneNode.PrimitiveType.ExtrudedText
                Return TextProfile.Defaults()
            Case SceneNode.PrimitiveType.RoundBox
                Return {0.8F, 0.8F, 0.8F, 0.2F}
            Case SceneNode.PrimitiveType.BoxFrame
                Return {1.0F, 1.0F, 1.0F, 0.15F}
            Case SceneNode.PrimitiveType.CappedTorus
                Return {1.2F, 1.5F, 0.3F}
            Case SceneNode.PrimitiveType.Link
                Return {0.8F, 1.0F, 0.2F}
            Case SceneNode.PrimitiveType.HexPrism
                Return {1.0F, 0.8F}
            Case SceneNode.PrimitiveType.Octahedron, SceneNode.PrimitiveType.Pyramid
                Return {1.0F}
            Case SceneNode.PrimitiveType.RoundedCylinder
                Return {1.0F, 0.2F, 1.0F}
            Case SceneNode.PrimitiveType.CappedCone
                Return {1.0F, 1.0F, 0.4F}
            Case SceneNode.PrimitiveType.RoundCone
                Return {1.0F, 0.8F, 0.3F}
            Case SceneNode.PrimitiveType.CutSphere
                Return {1.0F, 0.3F}
            Case SceneNode.PrimitiveType.CutHollowSphere
                Return {1.0F, 0.3F, 0.1F}
            Case SceneNode.PrimitiveType.SolidAngle
                Return {0.7F, 1.5F}
            Case SceneNode.PrimitiveType.EllipsoidBound
                Return {1.2F, 0.8F, 1.0F}
            Case SceneNode.PrimitiveType.TriPrismBound
                Return {1.0F, 1.0F}
            Case SceneNode.PrimitiveType.HollowCylinder
                Return {0.6F, 0.8F, 1.2F}
            Case SceneNode.PrimitiveType.DeathStar
                Return {1.5F, 1.0F, 1.2F}
            Case SceneNode.PrimitiveType.Rhombus
                Return {1.0F, 0.7F, 0.8F, 0.1F}
            Case SceneNode.PrimitiveType.ExtrudedCircle
                Return {1.0F, 0.7F}
            Case SceneNode.PrimitiveType.RevolvedCircle
                Return {0.5F, 1.5F}
            Case SceneNode.PrimitiveType.ExtrudedBox
                Return {1.0F, 0.8F, 0.7F}
            Case SceneNode.PrimitiveType.RevolvedBox
                Return {0.5F, 0.8F, 1.5F}
            Case SceneNode.PrimitiveType.ExtrudedRoundBox
                Return {1.0F, 0.8F, 0.2F, 0.7F}
            Case SceneNode.PrimitiveType.RevolvedRoundBox
                Return {0.5F, 0.8F, 0.1F, 1.5F}
            ' Triangle and hexagon profiles share defaults: radius 1.0 with half depth 0.7 when
            ' extruded, and radius 0.5 with axis offset 1.5 when revolved. 1.5 > 0.5 satisfies the
            ' axis offset check.
            Case SceneNode.PrimitiveType.ExtrudedTriangle, SceneNode.PrimitiveType.ExtrudedHexagon
                Return {1.0F, 0.7F}
            Case SceneNode.PrimitiveType.RevolvedTriangle, SceneNode.PrimitiveType.RevolvedHexagon
                Return {0.5F, 1.5F}
            Case SceneNode.PrimitiveType.ExtrudedTrapezoid
                Return {0.8F, 0.4F, 0.7F, 0.6F}
            Case SceneNode.PrimitiveType.RevolvedTrapezoid
                Return {0.8F, 0.4F, 0.7F, 1.5F}
            Case SceneNode.PrimitiveType.ExtrudedChamferBox
                Return {1.0F, 0.8F, 0.2F, 0.7F}
            Case SceneNode.PrimitiveType.RevolvedChamferBox
                Return {0.5F, 0.8F, 0.1F, 1.5F}
            Case SceneNode.PrimitiveType.ExtrudedIsoscelesTriangle
                Return {1.0F, 1.5F, 0.7F}
            Case SceneNode.PrimitiveType.RevolvedIsoscelesTriangle
                Return {0.5F, 0.8F, 1.5F}
            Case SceneNode.PrimitiveType.ExtrudedPentagon, SceneNode.PrimitiveType.ExtrudedOctagon
                Return {1.0F, 0.7F}
            Case SceneNode.PrimitiveType.RevolvedPentagon, SceneNode.PrimitiveType.RevolvedOctagon
                Return {0.5F, 1.5F}
            Case SceneNode.PrimitiveType.ExtrudedPie
                Return {0.7F, 1.0F, 0.7F}
            Case SceneNode.PrimitiveType.RevolvedPie
                Return {0.7F, 0.5F, 1.5F}
            Case SceneNode.PrimitiveType.ExtrudedCutDisk
                Return {1.0F, 0.3F, 0.7F}
            Case SceneNode.PrimitiveType.RevolvedCutDisk
                Return {0.5F, 0.2F, 1.5F}
            Case SceneNode.PrimitiveType.ExtrudedArc
                Return {0.8F, 1.0F, 0.15F, 0.7F}
            Case SceneNode.PrimitiveType.RevolvedArc
                Return {0.8F, 0.5F, 0.1F, 1.5F}
            Case SceneNode.PrimitiveType.ExtrudedRoundedX
                Return {1.0F, 0.2F, 0.7F}
            Case SceneNode.PrimitiveType.RevolvedRoundedX
                Return {0.5F, 0.1F, 1.5F}
            Case SceneNode.PrimitiveType.ExtrudedHeart
                Return {0.7F}
            Case SceneNode.PrimitiveType.RevolvedHeart
                Return {1.5F}
            Case SceneNode.PrimitiveType.ExtrudedRhombus
                Return {1.0F, 0.7F, 0.7F}
            Case SceneNode.PrimitiveType.RevolvedRhombus
                Return {0.6F, 0.5F, 1.5F}
            Case SceneNode.PrimitiveType.ExtrudedHexagram
                Return {1.0F, 0.7F}
            Case SceneNode.PrimitiveType.RevolvedHexagram
                Return {0.5F, 1.5F}
            Case SceneNode.PrimitiveType.ExtrudedVesica
                Return {1.0F, 0.5F, 0.7F}
            Case SceneNode.PrimitiveType.RevolvedVesica
                Return {0.6F, 0.3F, 1.5F}
            ' Separation 1.2 with radii 1.5 and 1.0 lies strictly between |1.5 - 1.0| = 0.5 and
            ' 1.5 + 1.0 = 2.5, so the default moon passes the two-point intersection check.
            Case SceneNode.PrimitiveType.ExtrudedMoon
                Return {1.2F, 1.5F, 1.0F, 0.7F}
            Case SceneNode.PrimitiveType.RevolvedMoon
                Return {0.7F, 1.0F, 0.5F, 1.5F}
            Case SceneNode.PrimitiveType.ExtrudedParallelogram
                Return {0.8F, 0.7F, 0.3F, 0.6F}
            Case SceneNode.PrimitiveType.RevolvedParallelogram
                Return {0.5F, 0.7F, 0.3F, 1.5F}
            Case SceneNode.PrimitiveType.ExtrudedUnevenCapsule
                Return {0.6F, 0.3F, 1.2F, 0.6F}
            Case SceneNode.PrimitiveType.RevolvedUnevenCapsule
                Return {0.6F, 0.3F, 1.2F, 1.5F}
            Case SceneNode.PrimitiveType.ExtrudedPentagram
                Return {1.0F, 0.6F}
            Case SceneNode.PrimitiveType.RevolvedPentagram
                Return {0.6F, 1.5F}
            Case SceneNode.PrimitiveType.ExtrudedTunnel
                Return {0.8F, 0.7F, 0.6F}
            Case SceneNode.PrimitiveType.RevolvedTunnel
                Return {0.8F, 0.7F, 1.5F}
            ' Kinds with no case get an empty array, which fails the length check in
            ' ValidationError for any kind that Labels does list.
            Case Else
                Return Array.Empty(Of Single)()
        End Select
    End Function

    ''' <summary>
    ''' Depends on enum declaration order: every member whose value lies between ExtrudedCircle and
    ''' RevolvedCustom, inclusive, counts as a profile. Inserting a non-profile member inside that
    ''' range, or moving one out of it, changes the result.
    ''' </summary>
    Public Shared Function IsProfile(ByVal kind As SceneNode.PrimitiveType) As Boolean
        Return kind >= SceneNode.PrimitiveType.ExtrudedCircle AndAlso kind <= SceneNode.PrimitiveType.RevolvedCustom
    End Function

    ''' <summary>
    ''' Only these two kinds are sent to CustomProfile by ValidationError.
    ''' </summary>
    Public Shared Function IsCustom(ByVal kind As SceneNode.PrimitiveType) As Boolean
        Return kind = SceneNode.PrimitiveType.ExtrudedCustom OrElse kind = SceneNode.PrimitiveType.RevolvedCustom
    End Function

    ''' <summary>
    ''' Names the parameter slots that may be zero or negative, which lets ValidationError skip its
    ''' positivity rule for them: the cut height at index 1 for the cut sphere and cut disk kinds,
    ''' and the skew at index 2 for parallelograms. For example, CutSphere {1.0, -0.3} passes the
    ''' positivity loop, and the cut height check then requires |-0.3| &lt; 1.0.
    ''' </summary>
    Public Shared Function IsSignedParameter(ByVal kind As SceneNode.PrimitiveType, ByVal index As Integer) As Boolean
        Select Case kind
            Case SceneNode.PrimitiveType.CutSphere, SceneNode.PrimitiveType.CutHollowSphere,
                 SceneNode.PrimitiveType.ExtrudedCutDisk, SceneNode.PrimitiveType.RevolvedCutDisk
                Return index = 1
            Case SceneNode.PrimitiveType.ExtrudedParallelogram, SceneNode.PrimitiveType.RevolvedParallelogram
                Return index = 2
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Within the profile range, an odd underlying enum value means revolved and an even one means
    ''' extruded. Each Revolved member therefore has to keep an odd value and each Extruded member
    ''' an even one, or this predicate breaks.
    ''' </summary>
    Public Shared Function IsRevolution(ByVal kind As SceneNode.PrimitiveType) As Boolean
        Return IsProfile(kind) AndAlso (CInt(kind) Mod 2) = 1
    End Function

    ''' <summary>
    ''' An explicit list; every kind not named here, including all profile kinds, returns False.
    ''' </summary>
    Public Shared Function SupportsExactElongation(ByVal kind As SceneNode.PrimitiveType) As Boolean
        Select Case kind
            Case SceneNode.PrimitiveType.Sphere, SceneNode.PrimitiveType.Box,
                 SceneNode.PrimitiveType.Cylinder, SceneNode.PrimitiveType.Torus,
                 SceneNode.PrimitiveType.Capsule, SceneNode.PrimitiveType.RoundBox,
                 SceneNode.PrimitiveType.BoxFrame, SceneNode.PrimitiveType.Link,
                 SceneNode.PrimitiveType.HexPrism, SceneNode.PrimitiveType.Octahedron,
                 SceneNode.PrimitiveType.RoundedCylinder
                Return True
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Returns Nothing when the parameters are acceptable, otherwise the message from the first
    ''' check that fails. The order of the checks decides which message is reported.
    ''' </summary>
    Public Shared Function ValidationError(ByVal kind As SceneNode.PrimitiveType,
                                           ByVal p As Single()) As String
        ' Swept kinds are validated only by SweepProfile. The compiled sweep it may produce is
        ' held in a local variable and is not returned from here.
        If kind = SceneNode.PrimitiveType.SweptCustom Then
            Dim compiled As CompiledSweep = Nothing
            Return SweepProfile.ValidationError(p, compiled)
        End If

        If kind = SceneNode.PrimitiveType.ExtrudedText Then
            Return TextProfile.ValidationError(p)
        End If

        ' Custom profile kinds are checked by CustomProfile, which receives the kind so that it
        ' can tell extruded from revolved.
        If IsCustom(kind) Then Return CustomProfile.ValidationError(kind, p)

        ' The label count is the required parameter count, so Labels is the single source of each
        ' kind's arity in this check.
        Dim parameterLabels As String() = Labels(kind)
        If parameterLabels.Length = 0 Then Return "Unsupported primitive type."
        ' OrElse short-circuits, so p.Length and the finiteness scan run only when p is not
        ' Nothing. NaN and either infinity fail the same check as a wrong length.
        If p Is Nothing OrElse p.Length <> parameterLabels.Length OrElse p.Any(Function(v As Single) Not Single.IsFinite(v)) Then
            Return "Incorrect or nonfinite primitive parameters."
        End If

        ' Each slot is checked in index order, and the magnitude cap comes before the sign rule,
        ' so signed slots are capped too. For example, RoundBox {0.8, 0, 0.8, 0.2} fails at index
        ' 1 with "Half Y must be positive."
        For index As Integer = 0 To p.Length - 1
            If Math.Abs(p(index)) > 1000000.0F Then Return "Primitive parameters must be within one million scene units."
            ' Zero counts as a failure, so every unsigned slot must be strictly positive.
            If Not IsSignedParameter(kind, index) AndAlso p(index) <= 0F Then
                Return parameterLabels(index) & " must be positive."
            End If
        Next

        ' All unsigned slots are known to be positive from here, so the kind checks below only
        ' compare sizes.
        Select Case kind
            Case SceneNode.PrimitiveType.HollowCylinder
                ' Equal radii are rejected: inner 0.8 with outer 0.8 fails, while the default 0.6
                ' with 0.8 passes.
                If p(0) >= p(1) Then Return "Outer radius must exceed inner radius."
            Case SceneNode.PrimitiveType.ExtrudedUnevenCapsule, SceneNode.PrimitiveType.RevolvedUnevenCapsule
                ' The default {0.6, 0.3, 1.2} gives a radius difference of 0.3, which is less than
                ' the separation of 1.2, so it passes.
                If Math.Abs(p(0) - p(1)) >= p(2) Then
                    Return "Radius difference must be less than center separation."
                End If
            Case SceneNode.PrimitiveType.DeathStar
                ' The separation in p(2) must lie strictly between |r0 - r1| and r0 + r1. The
                ' default {1.5, 1.0, 1.2} gives 0.5 < 1.2 < 2.5, which passes.
                If p(2) <= Math.Abs(p(0) - p(1)) OrElse p(2) >= p(0) + p(1) Then
                    Return "Cavity and outer sphere must intersect in a circle."
                End If
            Case SceneNode.PrimitiveType.ExtrudedVesica, SceneNode.PrimitiveType.RevolvedVesica
                If p(1) >= p(0) Then Return "Vesica half width must exceed half height."
            Case SceneNode.PrimitiveType.ExtrudedMoon, SceneNode.PrimitiveType.RevolvedMoon
                ' Here the separation comes first in p(0) and the radii are in p(1) and p(2), the
                ' reverse of the DeathStar layout.
                If p(0) <= Math.Abs(p(1) - p(2)) OrElse p(0) >= p(1) + p(2) Then
                    Return "Moon circles must intersect in two points."
                End If
            Case SceneNode.PrimitiveType.RoundBox
                ' The test is ">" rather than ">=", so a round radius equal to the smallest half
                ' extent is accepted.
                If p(3) > Math.Min(p(0), Math.Min(p(1), p(2))) Then Return "Round radius exceeds the box half extent."
            Case SceneNode.PrimitiveType.RoundedCylinder
                If p(1) > Math.Min(p(0), p(2)) Then Return "Round radius exceeds the cylinder radius or half height."
            Case SceneNode.PrimitiveType.CappedTorus, SceneNode.PrimitiveType.SolidAngle
                ' Pi is cast to Single before the comparison, so an aperture of 3.1416 fails.
                If p(0) >= CSng(Math.PI) Then Return "Aperture must be less than pi radians."
            Case SceneNode.PrimitiveType.CutSphere, SceneNode.PrimitiveType.CutHollowSphere
                ' The cut height is a signed slot, so it is bounded by |p(1)| < p(0). With radius
                ' 1.0, a cut height of either -1.0 or 1.0 fails.
                If Math.Abs(p(1)) >= p(0) Then Return "Cut height must be strictly between -radius and radius."
            Case SceneNode.PrimitiveType.RoundCone
                ' p(0) is the half height, so 2 * p(0) is the full height. The default {1.0, 0.8,
                ' 0.3} gives |0.5| < 2.0, which passes.
                If Math.Abs(p(1) - p(2)) >= 2.0F * p(0) Then
                    Return "Radius difference must be less than the cone height."
                End If
            Case SceneNode.PrimitiveType.RevolvedCircle, SceneNode.PrimitiveType.RevolvedTriangle,
                 SceneNode.PrimitiveType.RevolvedHexagon
                If p(1) <= p(0) Then Return "Axis offset must exceed the profile radius."
            Case SceneNode.PrimitiveType.RevolvedBox
                If p(2) <= p(0) Then Return "Axis offset must exceed the profile half width."
            Case SceneNode.PrimitiveType.RevolvedRoundBox
                ' The corner radius check runs before the axis offset check, so a box that breaks
                ' both rules reports the corner error.
                If p(2) > Math.Min(p(0), p(1)) Then Return "Corner radius exceeds the profile half extent."
                If p(3) <= p(0) Then Return "Axis offset must exceed the profile half width."
            Case SceneNode.PrimitiveType.RevolvedTrapezoid
                ' The axis offset is compared with the wider of the two half widths: {0.8, 0.4,
                ' 0.7, 1.5} needs more than 0.8.
                If p(3) <= Math.Max(p(0), p(1)) Then
                    Return "Axis offset must exceed both trapezoid half widths."
                End If
            Case SceneNode.PrimitiveType.ExtrudedRoundBox
                If p(2) > Math.Min(p(0), p(1)) Then Return "Corner radius exceeds the profile half extent."
            Case SceneNode.PrimitiveType.ExtrudedChamferBox, SceneNode.PrimitiveType.RevolvedChamferBox
                If p(2) > Math.Min(p(0), p(1)) Then Return "Chamfer exceeds the profile half extent."
            Case SceneNode.PrimitiveType.ExtrudedPie, SceneNode.PrimitiveType.RevolvedPie,
                 SceneNode.PrimitiveType.ExtrudedArc, SceneNode.PrimitiveType.RevolvedArc
                If p(0) >= CSng(Math.PI) Then Return "Aperture must be less than pi radians."
            Case SceneNode.PrimitiveType.ExtrudedCutDisk, SceneNode.PrimitiveType.RevolvedCutDisk
                If Math.Abs(p(1)) >= p(0) Then Return "Cut height must be strictly between -radius and radius."
        End Select

        ' These axis offset checks run only if the Select above did not return. For the revolved
        ' chamfer box, the chamfer is checked first and the axis offset second.
        If kind = SceneNode.PrimitiveType.RevolvedChamferBox AndAlso p(3) <= p(0) Then
            Return "Axis offset must exceed the profile half width."
        End If
        If kind = SceneNode.PrimitiveType.RevolvedIsoscelesTriangle AndAlso p(2) <= p(0) Then
            Return "Axis offset must exceed the profile half width."
        End If
        If kind = SceneNode.PrimitiveType.RevolvedPentagon OrElse kind = SceneNode.PrimitiveType.RevolvedOctagon Then
            If p(1) <= p(0) Then Return "Axis offset must exceed the profile radius."
        End If
        If kind = SceneNode.PrimitiveType.RevolvedPie AndAlso p(2) <= p(1) Then
            Return "Axis offset must exceed the profile radius."
        End If
        If kind = SceneNode.PrimitiveType.RevolvedCutDisk AndAlso p(2) <= p(0) Then
            Return "Axis offset must exceed the profile radius."
        End If
        ' The arc reaches out to its major radius plus its tube radius. The default 0.5 + 0.1 =
        ' 0.6 is below the offset of 1.5.
        If kind = SceneNode.PrimitiveType.RevolvedArc AndAlso p(3) <= p(1) + p(2) Then
            Return "Axis offset must exceed the arc's outer radius."
        End If
        If kind = SceneNode.PrimitiveType.RevolvedRoundedX AndAlso p(2) <= p(0) + p(1) Then
            Return "Axis offset must exceed the profile width and rounding."
        End If
        ' The heart has no size slot, so the offset is compared with the fixed value of 1.0 rather
        ' than with another parameter.
        If kind = SceneNode.PrimitiveType.RevolvedHeart AndAlso p(0) <= 1.0F Then
            Return "Axis offset must exceed one scene unit."
        End If
        If kind = SceneNode.PrimitiveType.RevolvedRhombus AndAlso p(2) <= p(0) Then
            Return "Axis offset must exceed the rhombus X diagonal."
        End If
        ' The offset must exceed twice the radius: a radius of 0.5 needs more than 1.0, and the
        ' default of 1.5 passes.
        If kind = SceneNode.PrimitiveType.RevolvedHexagram AndAlso p(1) <= 2.0F * p(0) Then
            Return "Axis offset must exceed twice the hexagram radius."
        End If
        If kind = SceneNode.PrimitiveType.RevolvedVesica AndAlso p(2) <= p(0) Then
            Return "Axis offset must exceed the vesica half width."
        End If
        If kind = SceneNode.PrimitiveType.RevolvedMoon AndAlso p(3) <= p(1) Then
            Return "Axis offset must exceed the moon outer radius."
        End If
        ' The skew is signed, so its absolute value is used: half width 0.5 with skew -0.3 needs
        ' an offset greater than 0.8.
        If kind = SceneNode.PrimitiveType.RevolvedParallelogram AndAlso p(3) <= p(0) + Math.Abs(p(2)) Then
            Return "Axis offset must exceed half width plus absolute skew."
        End If
        If kind = SceneNode.PrimitiveType.RevolvedUnevenCapsule AndAlso p(3) <= Math.Max(p(0), p(1)) Then
            Return "Axis offset must exceed both capsule radii."
        End If
        If kind = SceneNode.PrimitiveType.RevolvedPentagram AndAlso p(1) <= p(0) Then
            Return "Axis offset must exceed the pentagram radius."
        End If
        If kind = SceneNode.PrimitiveType.RevolvedTunnel AndAlso p(2) <= p(0) Then
            Return "Axis offset must exceed the tunnel half width."
        End If

        ' Nothing here means that every check passed.
        Return Nothing
    End Function
End Class
End Namespace
