' Holds a scene prepared for GPU upload as flat float and integer arrays along with bounds,
' texture names and flags; every array property starts empty rather than Nothing.
Option Strict On
Option Explicit On
Option Infer Off

Namespace Core.Rendering.D3D

    Friend NotInheritable Class GpuSceneLayout
        ''' <summary>
        ''' Each record is 32 bytes (8 floats) in the index data and 192 bytes (48 floats) in the
        ''' material data.
        ''' </summary>
        Public Const IndexStrideBytes As Integer = 32
        Public Const MaterialStrideBytes As Integer = 192

        Public Property CullMargin As Single
        Public Property Bounds As Utils.Math.BoundingBox = Utils.Math.BoundingBox.Empty
        ''' <summary>
        ''' Separate from Bounds, which starts as BoundingBox.Empty.
        ''' </summary>
        Public Property HasBounds As Boolean
        Public Property Materials As Single() = Array.Empty(Of Single)()
        Public Property OutlineInfo As Single() = Array.Empty(Of Single)()
        Public Property OutlineMaps As Single() = Array.Empty(Of Single)()

        Public Property OutlineLayers As Integer
        Public Property Textures As String() = Array.Empty(Of String)()
        Public Property MeshMaterialBases As Integer() = Array.Empty(Of Integer)()
        Public Property Index As Single() = Array.Empty(Of Single)()

        Public Property TrueDistances As Boolean = True
    End Class

End Namespace
