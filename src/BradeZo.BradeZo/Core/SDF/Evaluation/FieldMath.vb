' Turns primitive parameters and combine settings into signed distances. PrimitiveDistance
' computes the basic shapes itself, then sends profile kinds to ProfileMath, extruded text to a
' compiled TextProfile and every other kind to ExtendedFieldMath. Combine merges two distances by
' a boolean or detail mode, building on BlendMin, which falls back to SmoothMin for Smooth and any
' unlisted shape. Detail results are scaled by DetailSafety.
Imports System.Numerics
Imports SdfSceneNode = BradeZo.BradeZo.Core.Scene.SceneGraph.SceneNode
Namespace Core.SDF.Evaluation
Public Module FieldMath
    ''' <summary>
    ''' t weights b against a, and radius·t·(1−t) pulls the result below both inputs near a=b.
    ''' Example: a=b=0, radius 1: t=0.5, result −0.25.
    ''' </summary>
    Public Function SmoothMin(a As Single, b As Single, radius As Single) As Single
        If radius <= 0 Then Return MathF.Min(a, b)
        Dim t = Math.Clamp(0.5F + 0.5F * (b - a) / radius, 0.0F, 1.0F)
        Return b + (a - b) * t - radius * t * (1.0F - t)
    End Function

    Public Function BlendMin(a As Single, b As Single, radius As Single, shape As SdfSceneNode.BlendShape, steps As Integer) As Single
        ' Zero or negative radius gives the hard minimum for every shape.
        If radius <= 0 Then Return MathF.Min(a, b)
        Select Case shape
            Case SdfSceneNode.BlendShape.Round
                ' ua and ub are how far each input lies within radius. Example: a=b=0, radius 1
                ' gives 1−√2, about −0.414.
                Dim ua = MathF.Max(radius - a, 0.0F)
                Dim ub = MathF.Max(radius - b, 0.0F)
                Return MathF.Max(radius, MathF.Min(a, b)) - MathF.Sqrt(ua * ua + ub * ub)
            Case SdfSceneNode.BlendShape.Chamfer
                Return MathF.Min(MathF.Min(a, b), (a - radius + b) * 0.70710677F)
            Case SdfSceneNode.BlendShape.Stairs
                ' steps must be nonzero because it divides radius; floor wraps v into [0, 2s), so
                ' the step pattern repeats.
                Dim s = radius / steps
                Dim u = b - radius
                Dim v = u - a + s
                v -= 2.0F * s * MathF.Floor(v / (2.0F * s))
                Return MathF.Min(MathF.Min(a, b), 0.5F * (u + a + MathF.Abs(v - s)))
            Case SdfSceneNode.BlendShape.Columns
                ' Beyond the radius on either input, the blend reduces to the plain minimum.
                If a >= radius OrElse b >= radius Then Return MathF.Min(a, b)
                Dim s = radius * 1.4142135F / ((steps - 1) * 2 + 1.4142135F)
                Dim u = (a + b) * 0.70710677F - 0.70710677F * radius + s * 1.4142135F
                Dim v = (b - a) * 0.70710677F + If(steps Mod 2 = 1, s, 0.0F) + s
                v -= 2.0F * s * MathF.Floor(v / (2.0F * s)) + s
                Return MathF.Min(MathF.Min(MathF.Min(MathF.Sqrt(u * u + v * v) - s, u), a), b)
            Case SdfSceneNode.BlendShape.Bead
                Return MathF.Min(MathF.Min(a, b), MathF.Sqrt(a * a + b * b) - radius)
        End Select
        ' Reached for Smooth and for any shape without a case.
        Return SmoothMin(a, b, radius)
    End Function

    Public Function IsDetail(operation As SdfSceneNode.BooleanMode) As Boolean
        ' Relies on enum order: PanelCutter and every member declared after it count as detail
        ' modes.
        Return operation >= SdfSceneNode.BooleanMode.PanelCutter
    End Function

    Public Function DetailSafety(softness As Single, shape As SdfSceneNode.BlendShape) As Single
        ' Returns 1 when softness ≤ 0 or the shape is Smooth or Stairs; otherwise it returns a
        ' factor below 1, which shrinks the detail distances.
        Return If(softness <= 0 OrElse shape = SdfSceneNode.BlendShape.Smooth OrElse shape = SdfSceneNode.BlendShape.Stairs, 1.0F, 0.57735026F)
    End Function

    ''' <summary>
    ''' Boolean modes blend with radius. Detail modes treat radius as a feature size and blend with
    ''' softness through the two lambdas. Intersection and subtraction reuse BlendMin by negating
    ''' its inputs and output.
    ''' </summary>
    Public Function Combine(a As Single, b As Single, operation As SdfSceneNode.BooleanMode, radius As Single, Optional shape As SdfSceneNode.BlendShape = SdfSceneNode.BlendShape.Smooth, Optional steps As Integer = 4, Optional softness As Single = 0) As Single
        Dim blendUnion = Function(x As Single, y As Single) BlendMin(x, y, softness, shape, steps)
        Dim blendIntersect = Function(x As Single, y As Single) -BlendMin(-x, -y, softness, shape, steps)
        Dim safety = DetailSafety(softness, shape)
        Select Case operation
            Case SdfSceneNode.BooleanMode.Union : Return BlendMin(a, b, radius, shape, steps)
            ' Works out to max(a, −b) when unblended, removing b from a.
            Case SdfSceneNode.BooleanMode.Subtract : Return -BlendMin(-a, b, radius, shape, steps)
            Case SdfSceneNode.BooleanMode.Intersect : Return -BlendMin(-a, -b, radius, shape, steps)
            Case SdfSceneNode.BooleanMode.SymmetricDifference : Return MathF.Max(MathF.Min(a, b), -MathF.Max(a, b))
            Case SdfSceneNode.BooleanMode.PanelCutter : Return safety * blendIntersect(a, blendUnion(a + radius, 0.5F * radius - MathF.Abs(b)))
            ' Paint ignores b and leaves the geometry unchanged.
            Case SdfSceneNode.BooleanMode.Paint : Return a
            Case SdfSceneNode.BooleanMode.Relief : Return safety * blendUnion(a, blendIntersect(b, a - radius))
            Case SdfSceneNode.BooleanMode.Engrave : Return safety * blendIntersect(a, blendUnion(a + radius, (a + radius - MathF.Abs(b)) * 0.5F))
            Case SdfSceneNode.BooleanMode.Mask : Return safety * blendIntersect(a, b)
            Case SdfSceneNode.BooleanMode.Displace
                ' With no radius, Displace returns a; otherwise w is clamped to [0, radius] before
                ' offsetting a.
                If radius <= 0 Then Return a
                Dim w = Math.Clamp(blendUnion(blendIntersect(-b, 0.0F), radius), 0.0F, radius)
                Return safety * MathF.Max((a - w) * 0.5F, MathF.Min(a, MathF.Max(b - softness, a - radius)))
            Case SdfSceneNode.BooleanMode.Indent : Return safety * blendIntersect(a, blendUnion(-b, a + radius))
            Case Else : Throw New ArgumentOutOfRangeException(NameOf(operation))
        End Select
    End Function

    ''' <summary>
    ''' Compute the signed distance for a basic mathematical primitive.
    ''' For extended primitive types, delegates to ExtendedFieldMath.
    ''' </summary>
    Public Function PrimitiveDistance(kind As Scene.SceneGraph.SceneNode.PrimitiveType, p As Vector3, parameters As Single()) As Single
        Select Case kind
            Case SdfSceneNode.PrimitiveType.Sphere
                Return p.Length() - parameters(0)
            Case SdfSceneNode.PrimitiveType.Box
                ' Box and Cylinder halve their size parameters, so they take full extents; Capsule
                ' halves its length the same way.
                Dim q = Vector3.Abs(p) - New Vector3(parameters(0), parameters(1), parameters(2)) * 0.5F
                Return Vector3.Max(q, Vector3.Zero).Length() + MathF.Min(MathF.Max(q.X, MathF.Max(q.Y, q.Z)), 0.0F)
            Case SdfSceneNode.PrimitiveType.Cylinder
                Dim d = Vector2.Abs(New Vector2(New Vector2(p.X, p.Z).Length(), p.Y)) - New Vector2(parameters(0), parameters(1) * 0.5F)
                Return Vector2.Max(d, Vector2.Zero).Length() + MathF.Min(MathF.Max(d.X, d.Y), 0.0F)
            Case SdfSceneNode.PrimitiveType.Torus
                Dim q = New Vector2(New Vector2(p.X, p.Z).Length() - parameters(0), p.Y)
                Return q.Length() - parameters(1)
            Case SdfSceneNode.PrimitiveType.Capsule
                p.Y -= Math.Clamp(p.Y, -parameters(1) * 0.5F, parameters(1) * 0.5F)
                Return p.Length() - parameters(0)
            Case SdfSceneNode.PrimitiveType.Cone
                ' The apex sits at Y=−Height/2 and the base of radius parameters(0) at +Height/2;
                ' d1 measures to the side and d2 to the base disk.
                Dim k1 = New Vector2(parameters(0), -parameters(1))
                Dim q = New Vector2(New Vector2(p.X, p.Z).Length(), -(p.Y + parameters(1) * 0.5F))
                Dim d1 = q - k1 * Math.Clamp(Vector2.Dot(q, k1) / Vector2.Dot(k1, k1), 0.0F, 1.0F)
                Dim d2 = q - k1 * New Vector2(Math.Clamp(q.X / k1.X, 0.0F, 1.0F), 1.0F)
                Dim d = MathF.Min(Vector2.Dot(d1, d1), Vector2.Dot(d2, d2))
                Dim s = MathF.Max(-(q.X * k1.Y - q.Y * k1.X), -(q.Y - k1.Y))
                Return MathF.Sqrt(MathF.Max(d, 0.0F)) * MathF.Sign(s)
        End Select

        ' Profile primitives
        If Scene.SceneGraph.PrimitiveCatalog.IsProfile(kind) Then
            ' Profile kinds are checked only after the basic cases, and 360 is passed as the last
            ' argument.
            Return ProfileMath.ProfileSolidDistance(kind, p, parameters, 360.0F)
        End If

        ' Extruded text
        If kind = SdfSceneNode.PrimitiveType.ExtrudedText Then
            ' The text profile is compiled from parameters on every call.
            Return Scene.SceneGraph.TextProfile.Compile(parameters).Distance(p)
        End If

        ' Extended primitives dispatched to ExtendedFieldMath
        Return ExtendedFieldMath.Distance(kind, p, parameters)
    End Function
End Module
End Namespace
