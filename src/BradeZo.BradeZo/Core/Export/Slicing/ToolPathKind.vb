Namespace Core.Export.Slicing
    ''' <summary>
    ''' Types of toolpath section produced while slicing.
    ''' </summary>
    Public Enum ToolPathKind
        ''' <summary>
        ''' Implicit values start at 0; inserting members renumbers later ones.
        ''' </summary>
        OuterWall
        InnerWall
        Solid
        Infill
        Skirt
        Bridge
        Support
    End Enum
End Namespace
