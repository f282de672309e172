Namespace Core.Export.MeshGeneration
    ''' <summary>
    ''' Supported isosurface extraction strategies for mesh generation/export.
    ''' </summary>
    Public Enum MeshMethod
        ''' <summary>
        ''' Members are numbered from 0 in declaration order; reordering renumbers them.
        ''' </summary>
        TangentSurfing
        MarchingCubes
        MarchingTetrahedra
        SurfaceNets
        DualContouring
        DualMarchingCubes
        ManifoldDualContouring
        ExtendedMarchingCubes
        AdaptiveDualContouring
    End Enum
End Namespace
