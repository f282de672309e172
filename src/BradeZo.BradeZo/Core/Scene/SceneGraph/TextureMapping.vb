Namespace Core.Scene.SceneGraph
    ''' <summary>
    ''' Texture sampling modes used when UVs are absent or insufficient.
    ''' </summary>
    Public Enum TextureMapping As Byte
        ''' <summary>
        ''' Byte-backed; Triplanar is 0, the value of an unset mapping.
        ''' </summary>
        Triplanar
        Box
        Planar
        Spherical
        Cylindrical
        UV
    End Enum
End Namespace
