Imports System.Numerics

Namespace Core.Scene.SceneGraph
    ''' <summary>
    ''' A named camera used during scene playback or inspection.
    ''' </summary>
    Public Structure SceneCamera
        ''' <summary>
        ''' In a default SceneCamera, Id is Guid.Empty and Name is Nothing, since String is a
        ''' reference type.
        ''' </summary>
        Public Id As Guid
        Public Name As String
        Public Position As Vector3
        Public Forward As Vector3
        Public Up As Vector3
        Public FovDegrees As Single
        Public LensRadius As Single
        Public FocusDistance As Single
    End Structure
End Namespace
