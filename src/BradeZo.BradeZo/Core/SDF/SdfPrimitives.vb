Namespace Core.SDF.SdfPrimitives
    ''' <summary>
    ''' A primitive entry of the scene tree, shown by its name (MainWindow's tree templates).
    ''' </summary>
    Public NotInheritable Class SdfPrimitiveNode
        Public Property Name As String
    End Class

    ''' <summary>
    ''' A group entry of the scene tree, shown by its name (MainWindow's tree templates).
    ''' </summary>
    Public NotInheritable Class SdfGroupNode
        Public Property Name As String
    End Class
End Namespace
