Imports System.Numerics
Imports BradeZo.BradeZo.Core.Scene.SceneGraph
Imports BradeZo.BradeZo.Utils.Math

Namespace Core.SDF.Evaluation
    ''' <summary>
    ''' A single field instruction. Leaves are primitives and sweeps that carry
    ''' their frozen evaluation data; internal nodes are booleans.
    ''' </summary>
    Friend NotInheritable Class FieldInstruction

        Public Property Primitive As SceneNode.PrimitiveType

        Public Property Parameters As Single()

        ''' <summary>A path/rail sweep; null for a primitive or boolean instruction.</summary>
        Public Property Sweep As CompiledSweep

        ''' <summary>A text solid; null for any other instruction.</summary>
        Public Property Text As CompiledText

        ''' <summary>Instance world-to-local transform.</summary>
        Public Property Inverse As Matrix4x4

        ''' <summary>Conservative distance scale applied after de-deformation.</summary>
        Public Property DistanceScale As Single

        ''' <summary>Shell offset of the instance (zero for sweep/boolean).</summary>
        Public Property SelfOffset As Single

        ''' <summary>True for an onion ring whose pieces stay in place.</summary>
        Public Property SelfOnion As Boolean

        ''' <summary>Concentric onion rings stacked around the surface.</summary>
        Public Property OnionLayerCount As Integer = 1

        ''' <summary>Distance between successive onion rings (local units).</summary>
        Public Property OnionLayerSpacing As Single = 0.3F

        Public Property Elongation As Vector3

        ''' <summary>Warp applied before the shape is evaluated.</summary>
        Public Property Deformation As PrimitiveDeformation = PrimitiveDeformation.None

        ''' <summary>How far a taper displaces the shape along each axis.</summary>
        Public Property TaperReach As Vector3

        ''' <summary>How far a twist displaces the shape around each axis.</summary>
        Public Property TwistReach As Vector3

        Public Property RevolutionAngleDegrees As Single = 360.0F

        Public Property PrimitiveId As Integer

        Public Property Tool As Integer

        Public Property Material As SurfaceMaterial = SurfaceMaterial.Default

        ''' <summary>Source height map for the relief; null for no relief.</summary>
        Public Property Height As HeightMap

        ''' <summary>
        ''' World-to-UV projection of the relief; identity (default) maps the
        ''' local horizontal axes onto the relief rectangle.
        ''' </summary>
        Public Property TextureProjection As Matrix4x4 = Matrix4x4.Identity

        ''' <summary>The exact height lookup, retained for the polish step.</summary>
        Public Property HeightProbe As Func(Of Vector3, Single)

        Public Property IsOperation As Boolean

        Public Property Operation As SceneNode.BooleanMode

        Public Property BlendRadius As Single

        Public Property BlendShape As SceneNode.BlendShape

        ''' <summary>Steps of a staircase blend; ignored by other shapes.</summary>
        Public Property BlendSteps As Integer = 4

        Public Property EdgeSoftness As Single

        Public Property MaterialBlend As SceneNode.MaterialBlend

        Public Property MaterialWidth As Single

        Public Property Domain As DomainKind

        ''' <summary>Model→world, for anisotropic distance correction and strokes.</summary>
        Public Property World As Matrix4x4 = Matrix4x4.Identity

        ''' <summary>World inflation of the outline; zero for an ordinary union.</summary>
        Public Property OutlineReach As Single

        ''' <summary>Skeleton binding for a deformed instance; null when rigid.</summary>
        Public Property Skin As SkinBinding

        ''' <summary>Index of the first instruction of this node's domain.</summary>
        Public Property DomainStart As Integer

        ''' <summary>
        ''' The world-space bound of a leaf: its raw primitive or sweeping,
        ''' the shell offset, the deformation, then the material's height
        ''' reach.
        ''' </summary>
        Public Function WorldBounds() As BoundingBox
            Dim localToWorld As Matrix4x4
            ' Inverse holds world-to-local, so the bound needs it inverted. A singular matrix (for
            ' example a zero scale) yields an unbounded box, so the step is never culled rather
            ' than given a wrong bound.
            If Not Matrix4x4.Invert(Me.Inverse, localToWorld) Then
                Return BoundingBox.Unbounded
            End If

            ' A sweep carries its own local bound, so the primitive parameters, elongation and
            ' revolution angle are not used here.
            If Me.Sweep IsNot Nothing Then
                ' The shell offset pads every local axis before the transform. With SelfOffset
                ' 0.2, a local box from -1 to 1 grows to -1.2 to 1.2 and is then scaled by the
                ' instance transform.
                Dim e As New Vector3(Me.SelfOffset)
                Dim box = Me.Sweep.Bounds
                ' Deformation is widened only after the box is in world space, and it is given the
                ' same local-to-world matrix to work with.
                box = SceneCompiler.DeformedBounds(BoundingBox.TransformAABB(
                    New BoundingBox(box.Min - e, box.Max + e), localToWorld),
                    Me.Deformation, localToWorld)
                ' The material's height reach is added last, in world space, so the deformation
                ' and instance scale never stretch it.
                Return box.Expanded(Me.Material.HeightReach)
            End If

            ' The primitive path follows the same order as the sweep: shell offset and transform
            ' inside GetPrimitiveBounds, then deformation, then height reach.
            Dim result = SceneCompiler.DeformedBounds(SceneCompiler.GetPrimitiveBounds(
                Me.Primitive, Me.Parameters, Me.SelfOffset, localToWorld,
                Me.Elongation, Me.RevolutionAngleDegrees), Me.Deformation, localToWorld)
            Return result.Expanded(Me.Material.HeightReach)
        End Function

    End Class
End Namespace
