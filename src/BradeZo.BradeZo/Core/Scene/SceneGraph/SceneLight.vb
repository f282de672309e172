' Value type for one scene light, whose Kind selects Point, Spot or Sun, stored with its position,
' direction, colour, strength and shape parameters.
Imports System.Numerics

Namespace Core.Scene.SceneGraph
    ''' <summary>
    ''' A light emitter placed in the scene.
    ''' </summary>
    Public Structure SceneLight
        Public Id As Guid
        Public Kind As LightKind
        Public Position As Vector3
        Public Direction As Vector3
        Public Colour As Vector3
        Public Strength As Single
        Public Size As Single
        Public ConeDegrees As Single
        Public Softness As Single
    End Structure
End Namespace
