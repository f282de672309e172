' Wraps an SdfKit.SdfFunc as an ISdf and keeps what is needed to evaluate and bound it: a type
' label, a private copy of the parameters, a primitive kind, an accumulated transform matrix and
' blend settings. A distance query maps the world point through the inverse transform, evaluates
' either a built-in formula chosen by Kind or the wrapped function, then subtracts the
' self-smoothing radius and rescales the result. This class stores BooleanMode and SmoothingRadius
' but does not use them itself; GpuMultiPrimitive reads them when it combines children.
Imports System.Numerics
Imports BradeZo.BradeZo.Core.SDF.Evaluation
Imports BradeZo.BradeZo.Core.Scene.SceneGraph
Imports SdfKit
Imports BradeZo.BradeZo.Utils.Math

Namespace Core.SDF.SdfKitIntegration
''' <summary>
''' Adapter class that wraps SdfKit.SdfFunc to implement BradeZo's ISdf interface.
''' </summary>
Public Class SdfKitAdapter
    Implements ISdf

    Private ReadOnly _sdfFunc As SdfKit.SdfFunc
    ''' <summary>
    ''' Starts at identity and changes only through Transform; GetDistance and GetBounds both read
    ''' it.
    ''' </summary>
    Private _transform As System.Numerics.Matrix4x4 = System.Numerics.Matrix4x4.Identity
    Private ReadOnly _primitiveType As String
    Private ReadOnly _parameters As single()
    Private ReadOnly _kind As SdfPrimitiveKind
    Private _booleanMode As SceneNode.BooleanMode
    Private _smoothingRadius As single = 0.0F
    Private _selfSmoothRadius As single = 0.0F

    ''' <summary>
    ''' Creates a new SdfKitAdapter wrapping the specified SdfFunc.
    ''' </summary>
    Public Sub New(sdfFunc As SdfKit.SdfFunc)
        Me.New(sdfFunc, "Unknown", System.Array.Empty(Of single)())
    End Sub

    ''' <summary>
    ''' Creates a new SdfKitAdapter wrapping the specified SdfFunc with metadata.
    ''' </summary>
    Public Sub New(sdfFunc As SdfKit.SdfFunc, primitiveType As String, parameters As Single(),
                   Optional kind As SdfPrimitiveKind = SdfPrimitiveKind.Unknown)
        If sdfFunc Is Nothing Then
            Throw New ArgumentNullException(NameOf(sdfFunc))
        End If
        _sdfFunc = sdfFunc
        _primitiveType = primitiveType
        ' Copies the caller's array, so later edits to it do not change this adapter; Nothing
        ' becomes an empty array.
        _parameters = CType(If(parameters, Array.Empty(Of single)()).Clone(), single())
        _kind = kind
        _booleanMode = SceneNode.BooleanMode.Union
    End Sub

    ''' <summary>
    ''' These values are cast directly to SceneNode.PrimitiveType in GetDistance and GetBounds, so
    ''' each one must match the corresponding member there.
    ''' </summary>
    Public Enum SdfPrimitiveKind As Byte
        Unknown = 0
        Sphere = 1
        Box = 2
        Cylinder = 3
        Torus = 5
        Capsule = 6
        Cone = 7
    End Enum

    Public Function GetDistance(point As Vector3) As Single Implements ISdf.GetDistance
        ' Apply transformation to point (inverse transform)
        Dim inverseTransform As Matrix4x4
        ' A singular matrix, such as one produced by a zero scale, has no inverse, and the point
        ' is then treated as infinitely far away; the inverse is recomputed on every call.
        If Matrix4x4.Invert(_transform, inverseTransform) = False Then
            Return Single.PositiveInfinity
        End If

        Dim transformedPoint As Vector3 = Vector3.Transform(point, inverseTransform)

        ' Kind Unknown uses the W component of the wrapped function; every other kind ignores
        ' _sdfFunc and evaluates the stored parameters.
        Dim distance = If(_kind = SdfPrimitiveKind.Unknown,
            _sdfFunc(transformedPoint).W,
            FieldMath.PrimitiveDistance(
                CType(_kind, SceneNode.PrimitiveType),
                transformedPoint,
                _parameters))

        ' Subtracting SelfSmoothRadius grows the surface outward: a local distance of 1 with a
        ' radius of 0.25 becomes 0.75, and the factor from the inverse matrix then converts it to
        ' world units.
        Return (distance - _selfSmoothRadius) * AffineDistance.ScaleFromInverse(inverseTransform)
    End Function

    Public Function GetBounds() As BoundingBox Implements ISdf.GetBounds
        Return SceneCompiler.GetPrimitiveBounds(
            CType(_kind, SceneNode.PrimitiveType),
            _parameters,
            _selfSmoothRadius,
            _transform,
            Vector3.Zero,
            360.0F)
    End Function

    Public Sub Transform(transformation As Matrix4x4) Implements ISdf.Transform
        ' Post-multiplies the matrix, so each new transform acts after those already applied.
        _transform *= transformation
    End Sub

    Public ReadOnly Property TransformMatrix As Matrix4x4
        Get
            Return _transform
        End Get
    End Property

    Public Function Clone() As ISdf Implements ISdf.Clone
        ' The clone shares the SdfFunc delegate but copies the parameters, transform and blend
        ' settings, so transforming the clone leaves this instance unchanged.
        Return New SdfKitAdapter(_sdfFunc, _primitiveType, CType(_parameters.Clone(), single()), _kind) With {
            ._transform = Me._transform,
            ._booleanMode = Me._booleanMode,
            ._smoothingRadius = Me._smoothingRadius,
            ._selfSmoothRadius = Me._selfSmoothRadius
        }
    End Function

    Public ReadOnly Property SdfFunction As SdfKit.SdfFunc
        Get
            Return _sdfFunc
        End Get
    End Property

    Public ReadOnly Property PrimitiveType As String
        Get
            Return _primitiveType
        End Get
    End Property

    Public ReadOnly Property Kind As SdfPrimitiveKind
        Get
            Return _kind
        End Get
    End Property

    Public ReadOnly Property Parameters As Single()
        Get
            ' Returns a new copy each time, so editing it does not affect evaluation.
            Return CType(_parameters.Clone(), Single())
        End Get
    End Property

    Public Property BooleanMode As SceneNode.BooleanMode
        Get
            Return _booleanMode
        End Get
        Set(value As SceneNode.BooleanMode)
            _booleanMode = value
        End Set
    End Property

    Public Property SmoothingRadius As Single
        Get
            Return _smoothingRadius
        End Get
        Set(value As Single)
            ' Negative radii are clamped to zero; SelfSmoothRadius follows the same rule.
            _smoothingRadius = If(value < 0.0F, 0.0F, value)
        End Set
    End Property

    Public Property SelfSmoothRadius As Single
        Get
            Return _selfSmoothRadius
        End Get
        Set(value As Single)
            _selfSmoothRadius = If(value < 0.0F, 0.0F, value)
        End Set
    End Property

End Class
End Namespace
