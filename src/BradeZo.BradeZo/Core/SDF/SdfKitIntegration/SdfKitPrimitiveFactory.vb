' Exposes the Factories.SdfKitPrimitiveFactory builders under the SdfKitIntegration namespace by
' forwarding each call unchanged, so both entry points give identical results, validation and
' exceptions. The class holds no state and adds no logic of its own.
Imports BradeZo.BradeZo.Core.SDF.Evaluation
Imports BradeZo.BradeZo.Core.Scene.SceneGraph
Imports System.Numerics

Namespace Core.SDF.SdfKitIntegration
''' <summary>
''' Factory class for creating SDF primitives using SdfKit.
''' </summary>
Public NotInheritable Class SdfKitPrimitiveFactory

    ''' <summary>
    ''' The private constructor, together with NotInheritable, keeps this class a static-only entry
    ''' point.
    ''' </summary>
    Private Sub New()
    End Sub

    Public Shared Function CreateSphere(radius As Single) As ISdf
        Return Factories.SdfKitPrimitiveFactory.CreateSphere(radius)
    End Function

    Public Shared Function CreateBox(size As Vector3) As ISdf
        Return Factories.SdfKitPrimitiveFactory.CreateBox(size)
    End Function

    Public Shared Function CreateBox(sizeX As Single, sizeY As Single, sizeZ As Single) As ISdf
        Return Factories.SdfKitPrimitiveFactory.CreateBox(sizeX, sizeY, sizeZ)
    End Function

    Public Shared Function CreateCylinder(radius As Single, height As Single) As ISdf
        Return Factories.SdfKitPrimitiveFactory.CreateCylinder(radius, height)
    End Function

    ''' <summary>
    ''' The shorter parameter names map to majorRadius and minorRadius, in the same order.
    ''' </summary>
    Public Shared Function CreateTorus(major As Single, minor As Single) As ISdf
        Return Factories.SdfKitPrimitiveFactory.CreateTorus(major, minor)
    End Function

    Public Shared Function CreateCapsule(radius As Single, height As Single) As ISdf
        Return Factories.SdfKitPrimitiveFactory.CreateCapsule(radius, height)
    End Function

    Public Shared Function CreateCone(radius As Single, height As Single) As ISdf
        Return Factories.SdfKitPrimitiveFactory.CreateCone(radius, height)
    End Function

    ''' <summary>
    ''' The target clones a and b before it builds the union.
    ''' </summary>
    Public Shared Function CreateUnion(a As ISdf, b As ISdf) As ISdf
        Return Factories.SdfKitPrimitiveFactory.CreateUnion(a, b)
    End Function

    Public Shared Function CreateSubtract(a As ISdf, b As ISdf) As ISdf
        Return Factories.SdfKitPrimitiveFactory.CreateSubtract(a, b)
    End Function

    Public Shared Function CreateIntersect(a As ISdf, b As ISdf) As ISdf
        Return Factories.SdfKitPrimitiveFactory.CreateIntersect(a, b)
    End Function

    Public Shared Function CreateTranslated(sdf As ISdf, offset As Vector3) As ISdf
        Return Factories.SdfKitPrimitiveFactory.CreateTranslated(sdf, offset)
    End Function

    ''' <summary>
    ''' The target throws ArgumentException when sdf is not an SdfKitAdapter.
    ''' </summary>
    Public Shared Function CreateColored(sdf As ISdf, color As Vector3) As ISdf
        Return Factories.SdfKitPrimitiveFactory.CreateColored(sdf, color)
    End Function

    Public Shared Function CreateColored(sdf As ISdf, r As Single, g As Single, b As Single) As ISdf
        Return Factories.SdfKitPrimitiveFactory.CreateColored(sdf, r, g, b)
    End Function

    Public Shared Function IsSdfKitBased(sdf As ISdf) As Boolean
        Return Factories.SdfKitPrimitiveFactory.IsSdfKitBased(sdf)
    End Function

    Public Shared Function GetSdfKitFunction(sdf As ISdf) As SdfKit.SdfFunc
        Return Factories.SdfKitPrimitiveFactory.GetSdfKitFunction(sdf)
    End Function

    ''' <summary>
    ''' The angles are in degrees; the target converts them to a quaternion.
    ''' </summary>
    Public Shared Function CreateRotated(sdf As ISdf, eulerDegrees As Vector3) As ISdf
        Return Factories.SdfKitPrimitiveFactory.CreateRotated(sdf, eulerDegrees)
    End Function

    Public Shared Function CreateRotated(sdf As ISdf, rotation As Quaternion) As ISdf
        Return Factories.SdfKitPrimitiveFactory.CreateRotated(sdf, rotation)
    End Function

    ''' <summary>
    ''' The target rejects zero scale components and accepts negative ones.
    ''' </summary>
    Public Shared Function CreateScaled(sdf As ISdf, scale As Vector3) As ISdf
        Return Factories.SdfKitPrimitiveFactory.CreateScaled(sdf, scale)
    End Function

End Class
End Namespace
