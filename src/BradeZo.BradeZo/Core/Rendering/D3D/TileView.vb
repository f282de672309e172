Imports System.Numerics
Imports System.Runtime.InteropServices

Namespace Core.Rendering.D3D
    ''' <summary>
    ''' Per-tile camera description.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Friend Structure TileView
        ' World-space camera description for the tile.
        Public Position As Vector3
        ''' <summary>
        ''' Sequential layout keeps the fields in declaration order. Reordering or adding a field
        ''' changes the struct's memory layout.
        ''' </summary>
        Public Forward As Vector3
        Public Right As Vector3
        Public Up As Vector3

        ' Projection parameters.
        Public TanHalfFov As Single
        Public OrthographicHalfHeight As Single
        Public Aspect As Single

        ' Surface extent of the tile.
        Public Width As Single
        Public Height As Single

        Public Epsilon As Single
    End Structure

End Namespace
