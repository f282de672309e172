Namespace Core.Export.Slicing
    ''' <summary>
    ''' Strategies for choosing where perimeter seams are placed.
    ''' </summary>
    Public Enum SeamPlacement
        ''' <summary>
        ''' Nearest is 0, the value of an unset SeamPlacement.
        ''' </summary>
        Nearest
        Rear
    End Enum
End Namespace
