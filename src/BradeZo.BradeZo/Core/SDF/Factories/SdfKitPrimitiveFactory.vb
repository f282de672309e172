' Builds ISdf shapes, boolean combinations and transformed copies, and returns each one as an
' SdfKitAdapter that wraps an SdfKit.SdfFunc with a type label, a parameter array and a primitive
' kind. Every primitive builder first checks that each size is finite and positive, so a bad
' argument throws ArgumentOutOfRangeException before any closure is built. The boolean builders
' clone both operands and evaluate the clones inside the new function. The transform builders
' clone the input and add a matrix to the clone, so the caller's object is not the one that
' receives the matrix. Coloring accepts only adapters, because it needs the wrapped SdfFunc.
Imports BradeZo.BradeZo.Core.SDF.Evaluation
Imports BradeZo.BradeZo.Core.SDF.SdfKitIntegration
Imports BradeZo.BradeZo.Core.Scene.SceneGraph
Imports System.Numerics
Imports SdfKit

Namespace Core.SDF.Factories
Public Class SdfKitPrimitiveFactory
    ''' <summary>
    ''' Creates a sphere primitive.
    ''' </summary>
    Public Shared Function CreateSphere(radius As Single) As ISdf
        ' NaN and infinities fail IsFinite, and zero or negative radii fail the second test; every
        ' primitive builder below uses the same guard pattern.
        If Single.IsFinite(radius) = False OrElse radius <= 0.0F Then Throw New ArgumentOutOfRangeException(NameOf(radius), "Radius must be > 0")
        Dim sphereFunc As SdfFunc = SdfFuncs.Sphere(radius)
        ' The radius is stored as the parameter array with Kind Sphere, so
        ' SdfKitAdapter.GetDistance evaluates through FieldMath.PrimitiveDistance using these
        ' parameters rather than through sphereFunc.
        Return New SdfKitAdapter(sphereFunc, "Sphere", New Single() {radius}, SdfKitAdapter.SdfPrimitiveKind.Sphere)
    End Function

    ''' <summary>
    ''' Creates a box primitive.
    ''' </summary>
    Public Shared Function CreateBox(size As Vector3) As ISdf
        ' Each component is checked on its own, so (1, 0, 1) or (1, NaN, 1) throws even though the
        ' other two components are valid.
        If Single.IsFinite(size.X) = False OrElse Single.IsFinite(size.Y) = False OrElse Single.IsFinite(size.Z) = False _
           OrElse size.X <= 0.0F OrElse size.Y <= 0.0F OrElse size.Z <= 0.0F Then
            Throw New ArgumentOutOfRangeException(NameOf(size), "Size components must be > 0")
        End If

        ' SdfFuncs.Box receives half of each size while the parameters keep the full size; a size
        ' of (2, 4, 6) passes (1, 2, 3) here and stores {2, 4, 6}.
        Dim boxFunc As SdfFunc = SdfFuncs.Box(size * 0.5F)
        Return New SdfKitAdapter(boxFunc, "Box", New Single() {size.X, size.Y, size.Z}, SdfKitAdapter.SdfPrimitiveKind.Box)
    End Function

    ''' <summary>
    ''' Packs the three sizes into a Vector3 so that validation happens once, in the Vector3
    ''' overload.
    ''' </summary>
    Public Shared Function CreateBox(sizeX As Single, sizeY As Single, sizeZ As Single) As ISdf
        Return CreateBox(New Vector3(sizeX, sizeY, sizeZ))
    End Function

    ''' <summary>
    ''' A cube of size 2 becomes CreateBox(2, 2, 2) and is stored with parameters {2, 2, 2} and Kind
    ''' Box.
    ''' </summary>
    Public Shared Function CreateCube(size As Single) As ISdf
        Return CreateBox(size, size, size)
    End Function

    ''' <summary>
    ''' Creates a cylinder primitive via SdfKit.
    ''' </summary>
    Public Shared Function CreateCylinder(radius As Single, height As Single) As ISdf
        If Single.IsFinite(radius) = False OrElse radius <= 0.0F Then Throw New ArgumentOutOfRangeException(NameOf(radius), "Radius must be > 0")
        If Single.IsFinite(height) = False OrElse height <= 0.0F Then Throw New ArgumentOutOfRangeException(NameOf(height), "Height must be > 0")

        ' SdfKit's cylinder is given half the height while the parameters keep the full height; a
        ' height of 4 passes 2 here and stores {radius, 4}.
        Dim halfHeight As Single = height * 0.5F
        ' Use SdfKit's native cylinder function
        Dim sdfKitCylinder As SdfKit.Sdf = SdfKit.Sdfs.Cylinder(radius, halfHeight)

        ' Wrap the Sdf in an SdfFunc for our adapter
        Dim cylinderFunc As SdfKit.SdfFunc = Function(p As Vector3) As Vector4
                                                 ' SdfKit.Sdf evaluates batches through Memory
                                                 ' buffers, so each single-point call wraps the point
                                                 ' in a one-element input array and reads the result
                                                 ' from a one-element output array; both arrays are
                                                 ' allocated again on every call.
                                                 Dim points(0 To 0) As Vector3
                                                 points(0) = p
                                                 Dim results(0 To 0) As Vector4
                                                 sdfKitCylinder.Invoke(New Memory(Of Vector3)(points), New Memory(Of Vector4)(results))
                                                 Return results(0)
                                             End Function

        Return New SdfKitAdapter(cylinderFunc, "Cylinder", New Single() {radius, height}, SdfKitAdapter.SdfPrimitiveKind.Cylinder)
    End Function

    ''' <summary>
    ''' Creates a torus primitive.
    ''' </summary>
    Public Shared Function CreateTorus(majorRadius As Single, minorRadius As Single) As ISdf
        If Single.IsFinite(majorRadius) = False OrElse majorRadius <= 0.0F Then Throw New ArgumentOutOfRangeException(NameOf(majorRadius), "Major radius must be > 0")
        If Single.IsFinite(minorRadius) = False OrElse minorRadius <= 0.0F Then Throw New ArgumentOutOfRangeException(NameOf(minorRadius), "Minor radius must be > 0")

        ' The ring lies in the XZ plane around the Y axis. For example, major 2, minor 0.5 and
        ' point (3, 0, 0) give q length 3, fromRing (1, 0) and distance 0.5.
        Dim torusFunc As SdfFunc = Function(p As Vector3) As Vector4
                                       Dim q As Vector2 = New Vector2(p.X, p.Z)
                                       Dim fromRing As Vector2 = New Vector2(q.Length() - majorRadius, p.Y)
                                       Dim torusDistance As Single = fromRing.Length() - minorRadius
                                       Return New Vector4(Vector3.One, torusDistance)
                                   End Function

        Return New SdfKitAdapter(torusFunc, "Torus", New Single() {majorRadius, minorRadius}, SdfKitAdapter.SdfPrimitiveKind.Torus)
    End Function

    ''' <summary>
    ''' Creates a capsule primitive.
    ''' </summary>
    Public Shared Function CreateCapsule(radius As Single, height As Single) As ISdf
        If Single.IsFinite(radius) = False OrElse radius <= 0.0F Then Throw New ArgumentOutOfRangeException(NameOf(radius), "Radius must be > 0")
        If Single.IsFinite(height) = False OrElse height <= 0.0F Then Throw New ArgumentOutOfRangeException(NameOf(height), "Height must be > 0")

        Dim capsuleFunc As SdfFunc = Function(p As Vector3) As Vector4
                                         ' The capsule's core is a segment on the Y axis from
                                         ' -height/2 to +height/2, so its full extent along Y is
                                         ' the height plus twice the radius.
                                         Dim halfHeight As Single = height * 0.5F
                                         ' Clamping p.Y to the segment finds the nearest axis
                                         ' point. With radius 1, height 4 and point (0, 5, 0),
                                         ' closestY is 2, axisPoint is (0, 3, 0) and the distance
                                         ' is 3 - 1 = 2; point (3, 1, 0) gives closestY 1 and also
                                         ' distance 2.
                                         Dim closestY As Single = Math.Max(-halfHeight, Math.Min(halfHeight, p.Y))
                                         Dim axisPoint As Vector3 = New Vector3(p.X, p.Y - closestY, p.Z)
                                         Dim axisDistance As Single = axisPoint.Length()
                                         Dim capsuleDistance As Single = axisDistance - radius
                                         ' XYZ is fixed at one, and only W carries the distance,
                                         ' as in the torus and cone functions.
                                         Return New Vector4(Vector3.One, capsuleDistance)
                                     End Function

        Return New SdfKitAdapter(capsuleFunc, "Capsule", New Single() {radius, height}, SdfKitAdapter.SdfPrimitiveKind.Capsule)
    End Function

    ''' <summary>
    ''' Creates a cone primitive.
    ''' </summary>
    Public Shared Function CreateCone(radius As Single, height As Single) As ISdf
        If Single.IsFinite(radius) = False OrElse radius <= 0.0F Then Throw New ArgumentOutOfRangeException(NameOf(radius), "Radius must be > 0")
        If Single.IsFinite(height) = False OrElse height <= 0.0F Then Throw New ArgumentOutOfRangeException(NameOf(height), "Height must be > 0")

        ' The closure captures this array once, in the same {radius, height} order that the
        ' adapter stores, and passes it to FieldMath.PrimitiveDistance on every call.
        Dim coneParameters As Single() = New Single() {radius, height}
        Dim coneFunc As SdfFunc = Function(p As Vector3) As Vector4
                                      Dim coneDistance As Single = FieldMath.PrimitiveDistance(
                                          SceneNode.PrimitiveType.Cone,
                                          p,
                                          coneParameters)

                                      Return New Vector4(Vector3.One, coneDistance)
                                  End Function

        Return New SdfKitAdapter(coneFunc, "Cone", New Single() {radius, height}, SdfKitAdapter.SdfPrimitiveKind.Cone)
    End Function

    ''' <summary>
    ''' Creates a union of two SDFs.
    ''' </summary>
    Public Shared Function CreateUnion(sdfA As ISdf, sdfB As ISdf) As ISdf
        ' Both operands must be present; Nothing on either side throws before anything is cloned.
        If sdfA Is Nothing OrElse sdfB Is Nothing Then Throw New ArgumentNullException("operand")

        ' For adapter operands, whose Clone copies the transform, later Transform calls on the
        ' caller's objects do not move the union, because the closure holds only the clones.
        Dim clonedA As ISdf = sdfA.Clone()
        Dim clonedB As ISdf = sdfB.Clone()

        Dim unionFunc As SdfFunc = Function(p As Vector3) As Vector4
                                       ' The blend arguments are fixed constants, so a
                                       ' SmoothingRadius set later on the returned adapter does
                                       ' not reach this call.
                                       Return New Vector4(
                                           Vector3.One,
                                           FieldMath.Combine(
                                               clonedA.GetDistance(p),
                                               clonedB.GetDistance(p),
                                               SceneNode.BooleanMode.Union,
                                               0.0F,
                                               SceneNode.BlendShape.Smooth,
                                               4,
                                               0.0F))
                                   End Function

        ' Kind Unknown with no parameters makes SdfKitAdapter.GetDistance use the W component of
        ' unionFunc instead of a built-in primitive formula.
        Return New SdfKitAdapter(unionFunc, "Union", Array.Empty(Of Single)(), SdfKitAdapter.SdfPrimitiveKind.Unknown)
    End Function

    ''' <summary>
    ''' Creates a subtraction of two SDFs.
    ''' </summary>
    Public Shared Function CreateSubtract(sdfA As ISdf, sdfB As ISdf) As ISdf
        If sdfA Is Nothing OrElse sdfB Is Nothing Then Throw New ArgumentNullException("operand")

        Dim clonedA As ISdf = sdfA.Clone()
        Dim clonedB As ISdf = sdfB.Clone()

        ' Subtract receives clonedA's distance as the first value and clonedB's as the second, in
        ' the same order as the sdfA, sdfB arguments.
        Dim subtractFunc As SdfFunc = Function(p As Vector3) As Vector4
                                          Return New Vector4(
                                              Vector3.One,
                                              FieldMath.Combine(
                                                  clonedA.GetDistance(p),
                                                  clonedB.GetDistance(p),
                                                  SceneNode.BooleanMode.Subtract,
                                                  0.0F,
                                                  SceneNode.BlendShape.Smooth,
                                                  4,
                                                  0.0F))
                                      End Function

        ' As with the union, the result is an Unknown-kind adapter, so it can be cloned,
        ' transformed or combined again.
        Return New SdfKitAdapter(subtractFunc, "Subtract", Array.Empty(Of Single)(), SdfKitAdapter.SdfPrimitiveKind.Unknown)
    End Function

    ''' <summary>
    ''' Creates an intersection of two SDFs.
    ''' </summary>
    Public Shared Function CreateIntersect(sdfA As ISdf, sdfB As ISdf) As ISdf
        If sdfA Is Nothing OrElse sdfB Is Nothing Then Throw New ArgumentNullException("operand")

        Dim clonedA As ISdf = sdfA.Clone()
        Dim clonedB As ISdf = sdfB.Clone()

        ' This has the same structure as the union and the subtraction; only the BooleanMode
        ' differs.
        Dim intersectFunc As SdfFunc = Function(p As Vector3) As Vector4
                                           Return New Vector4(
                                               Vector3.One,
                                               FieldMath.Combine(
                                                   clonedA.GetDistance(p),
                                                   clonedB.GetDistance(p),
                                                   SceneNode.BooleanMode.Intersect,
                                                   0.0F,
                                                   SceneNode.BlendShape.Smooth,
                                                   4,
                                                   0.0F))
                                       End Function

        Return New SdfKitAdapter(intersectFunc, "Intersect", Array.Empty(Of Single)(), SdfKitAdapter.SdfPrimitiveKind.Unknown)
    End Function

    ''' <summary>
    ''' Creates a translated SDF.
    ''' </summary>
    Public Shared Function CreateTranslated(sdf As ISdf, offset As Vector3) As ISdf
        ' Only finiteness is checked; a zero offset is allowed and leaves the position unchanged.
        If Single.IsFinite(offset.X) = False OrElse Single.IsFinite(offset.Y) = False OrElse Single.IsFinite(offset.Z) = False Then Throw New ArgumentOutOfRangeException(NameOf(offset))

        Dim result As ISdf = sdf.Clone()
        ' For an adapter, Transform post-multiplies the stored matrix, so this translation is
        ' applied after any rotation or scale already on the clone. Translating by (1, 0, 0) after
        ' a scale of 2 moves the shape by one unit, not two.
        result.Transform(Matrix4x4.CreateTranslation(offset))
        Return result
    End Function

    ''' <summary>
    ''' Creates a colored SDF using SdfKit.
    ''' </summary>
    Public Shared Function CreateColored(sdf As ISdf, color As Vector3) As ISdf
        ' Only adapters expose an SdfFunc to wrap, so any other ISdf, including Nothing, fails
        ' with ArgumentException.
        Dim adapter = TryCast(sdf, SdfKitAdapter)
        If adapter Is Nothing Then Throw New ArgumentException("SDF must be SdfKit-based for SdfKit coloring")

        ' Use SdfKit's native coloring functionality
        Dim coloredSdf As SdfFunc = SdfKit.SdfFuncEx.WithColor(adapter.SdfFunction, color)
        ' The new adapter reuses the original's label, parameters, kind and blend settings. With a
        ' known Kind, GetDistance still uses FieldMath.PrimitiveDistance, and the color exists
        ' only in SdfFunction.
        Dim result As New SdfKitAdapter(coloredSdf, adapter.PrimitiveType, adapter.Parameters, adapter.Kind) With {
            .BooleanMode = adapter.BooleanMode,
            .SmoothingRadius = adapter.SmoothingRadius,
            .SelfSmoothRadius = adapter.SelfSmoothRadius
        }
        ' A new adapter starts at the identity matrix, so multiplying in the original's matrix
        ' copies its placement exactly.
        result.Transform(adapter.TransformMatrix)
        Return result
    End Function

    ''' <summary>
    ''' Creates a colored SDF with RGB components.
    ''' </summary>
    Public Shared Function CreateColored(sdf As ISdf, red As Single, green As Single, blue As Single) As ISdf
        ' Red, green and blue go into X, Y and Z of the color vector, in that order.
        Return CreateColored(sdf, New Vector3(red, green, blue))
    End Function

    ''' <summary>
    ''' Checks if the SDF is created by this factory (SdfKit-based).
    ''' </summary>
    Public Shared Function IsSdfKitBased(sdf As ISdf) As Boolean
        ' TypeOf returns False for Nothing, so callers can test any value without a separate null
        ' check.
        Return TypeOf sdf Is SdfKitAdapter
    End Function

    ''' <summary>
    ''' Gets the underlying SdfKit function if available.
    ''' </summary>
    Public Shared Function GetSdfKitFunction(sdf As ISdf) As SdfKit.SdfFunc
        Dim adapter = TryCast(sdf, SdfKitAdapter)
        ' Non-adapter inputs return Nothing instead of throwing, so callers must test the result.
        Return If(adapter IsNot Nothing, adapter.SdfFunction, Nothing)
    End Function

    ''' <summary>
    ''' Creates a rotated SDF from Euler angles (degrees).
    ''' </summary>
    Public Shared Function CreateRotated(sdf As ISdf, eulerDegrees As Vector3) As ISdf
        ' Convert Euler angles (degrees) to quaternion
        Dim pitch As Single = eulerDegrees.X * CSng(Math.PI / 180.0)
        ' X is pitch, Y is yaw and Z is roll, and degrees are converted to radians by multiplying
        ' by pi over 180; (0, 90, 0) gives a yaw of pi/2 about the Y axis.
        Dim yaw As Single = eulerDegrees.Y * CSng(Math.PI / 180.0)
        Dim roll As Single = eulerDegrees.Z * CSng(Math.PI / 180.0)

        ' CreateFromYawPitchRoll applies roll about Z, then pitch about X, then yaw about Y.
        Dim quat As Quaternion = Quaternion.CreateFromYawPitchRoll(yaw, pitch, roll)
        Return CreateRotated(sdf, quat)
    End Function

    ''' <summary>
    ''' Creates a rotated SDF from quaternion.
    ''' </summary>
    Public Shared Function CreateRotated(sdf As ISdf, rotation As Quaternion) As ISdf
        ' A zero or non-finite quaternion has no usable direction, so it throws here instead of
        ' going on to normalize.
        If Single.IsFinite(rotation.LengthSquared()) = False OrElse rotation.LengthSquared() <= Single.Epsilon Then
            Throw New ArgumentOutOfRangeException(NameOf(rotation))
        End If

        ' Normalizing removes scale from the rotation matrix, so distances are not stretched by a
        ' quaternion that is not exactly unit length; (0, 0, 0, 2) becomes the identity rotation.
        Dim normalized As Quaternion = Quaternion.Normalize(rotation)
        Dim result As ISdf = sdf.Clone()
        result.Transform(Matrix4x4.CreateFromQuaternion(normalized))
        Return result
    End Function

    ''' <summary>
    ''' Creates a scaled SDF.
    ''' </summary>
    Public Shared Function CreateScaled(sdf As ISdf, scale As Vector3) As ISdf
        ' A zero on any axis is rejected because it makes the adapter's matrix non-invertible;
        ' negative values pass and mirror the shape.
        If Single.IsFinite(scale.X) = False OrElse Single.IsFinite(scale.Y) = False OrElse Single.IsFinite(scale.Z) = False _
           OrElse scale.X = 0.0F OrElse scale.Y = 0.0F OrElse scale.Z = 0.0F Then
            Throw New ArgumentOutOfRangeException(NameOf(scale))
        End If

        Dim result As ISdf = sdf.Clone()
        ' As with translation, the scale is applied after the clone's existing transform, so it
        ' also scales any earlier offset; translating by (1, 0, 0) and then scaling by 2 places
        ' the shape at (2, 0, 0).
        result.Transform(Matrix4x4.CreateScale(scale))
        Return result
    End Function

End Class
End Namespace
