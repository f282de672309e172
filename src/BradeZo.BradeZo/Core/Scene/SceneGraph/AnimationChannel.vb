Namespace Core.Scene.SceneGraph
    ''' <summary>
    ''' Transform channels that can be animated.
    ''' </summary>
    Public Enum AnimationChannel
        ''' <summary>
        ''' Position is 0; reordering the members changes their numeric values.
        ''' </summary>
        Position
        Rotation
        Scale
    End Enum
End Namespace
