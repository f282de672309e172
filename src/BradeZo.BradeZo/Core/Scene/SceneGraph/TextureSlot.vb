' Seven texture channels, implicitly numbered 0 to 6 in order, Albedo being the default.
Namespace Core.Scene.SceneGraph
    ''' <summary>
    ''' Texture channels.
    ''' </summary>
    Public Enum TextureSlot
        Albedo
        Normal
        Roughness
        Metallic
        Occlusion
        Emissive
        Height
    End Enum
End Namespace
