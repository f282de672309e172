Namespace Core.Export.Slicing
    ''' <summary>
    ''' Supported infill layouts when filling the interior of a layer.
    ''' </summary>
    Public Enum InfillPattern
        ''' <summary>
        ''' Lines is 0, so an unset InfillPattern reads as Lines.
        ''' </summary>
        Lines
        Grid
        Triangles
    End Enum
End Namespace
