' Byte-backed enumeration of three constraint kinds, fixed codes 0 to 2.
Namespace Core.Scene.SceneGraph
    Public Enum ConstraintKind As Byte
        LookAt = 0
        CopyRotation = 1
        CopyLocation = 2
    End Enum
End Namespace
