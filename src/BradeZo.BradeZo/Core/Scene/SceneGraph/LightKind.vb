Namespace Core.Scene.SceneGraph
    ''' <summary>
    ''' Light types supported by the scene lighting model.
    ''' </summary>
    Public Enum LightKind
        ''' <summary>
        ''' Point is 0, so an uninitialised light kind reads as Point.
        ''' </summary>
        Point
        Spot
        Sun
    End Enum
End Namespace
