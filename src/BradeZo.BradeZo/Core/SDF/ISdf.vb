Imports System.Numerics
Imports BradeZo.BradeZo.Utils.Math

Namespace Core.SDF
    ''' <summary>
    ''' Common contract for all signed distance primitives.
    ''' </summary>
    Public Interface ISdf
        ''' <summary>
        ''' Evaluates the signed distance to the surface: negative inside the volume.
        ''' </summary>
        Function GetDistance(point As Vector3) As Single

        ''' <summary>
        ''' Returns an axis aligned bounding box in local space.
        ''' </summary>
        Function GetBounds() As BoundingBox

        ''' <summary>
        ''' Applies a transformation matrix to the underlying geometry.
        ''' </summary>
        Sub Transform(transformation As Matrix4x4)

        ''' <summary>
        ''' Creates a deep copy suitable for serialization or cloning.
        ''' </summary>
        Function Clone() As ISdf
    End Interface

End Namespace
