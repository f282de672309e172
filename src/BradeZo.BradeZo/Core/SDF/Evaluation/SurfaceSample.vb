' Immutable record of one evaluation that holds the signed distance, the identifier of the
' primitive that produced it and a cut flag, all set only by the constructor.
Namespace Core.SDF.Evaluation
''' <summary>Evaluation result: signed distance and primitive identifier.</summary>
Public Structure SurfaceSample

    Public Sub New(distance As Single, primitiveId As Integer, isCut As Boolean)
        Me.Distance = distance
        Me.PrimitiveId = primitiveId
        Me.IsCut = isCut
    End Sub

    Readonly Property Distance As Single
    Readonly Property PrimitiveId As Integer
    Readonly Property IsCut As Boolean
End Structure
End Namespace
