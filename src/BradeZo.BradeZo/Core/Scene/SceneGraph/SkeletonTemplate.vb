' Eight skeleton presets, numbered implicitly from 0 in declaration order.
Namespace Core.Scene.SceneGraph
    Public Enum SkeletonTemplate
        Human
        Quadruped
        Bird
        Fish
        Snake
        Spider
        Insect
        Tentacle
    End Enum
End Namespace
