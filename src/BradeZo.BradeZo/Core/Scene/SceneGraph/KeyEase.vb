' Byte-backed easing modes coded 0 to 2; Step is bracketed as a keyword.
Namespace Core.Scene.SceneGraph
    Public Enum KeyEase As Byte
        Linear = 0
        Smooth = 1
        [Step] = 2
    End Enum
End Namespace
