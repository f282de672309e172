Namespace Core.Scene.SceneGraph

    ''' <summary>
    ''' One constraint on a node. It names its kind, the node it refers to and how strongly it acts.
    ''' </summary>
    Public NotInheritable Class NodeConstraint
        Implements IEquatable(Of NodeConstraint)

        Public ReadOnly Kind As ConstraintKind
        Public ReadOnly Target As Guid
        Public ReadOnly Influence As Single

        ''' <param name="kind">The type of constraint.</param>
        ''' <param name="target">The node the constraint refers to.</param>
        ''' <param name="influence">How much the constraint acts.</param>
        Public Sub New(kind As ConstraintKind, target As Guid, Optional influence As Single = 1)
            Me.Kind = kind
            Me.Target = target
            Me.Influence = influence
        End Sub

        ''' <inheritdoc/>
        Public Overloads Function Equals(other As NodeConstraint) As Boolean Implements IEquatable(Of NodeConstraint).Equals
            ' Influence is compared exactly, so values differing only in the last bit make
            ' different constraints; Nothing is never equal.
            Return other IsNot Nothing AndAlso Kind = other.Kind AndAlso Target = other.Target AndAlso Influence = other.Influence
        End Function

        Public Overrides Function Equals(obj As Object) As Boolean
            Return Equals(TryCast(obj, NodeConstraint))
        End Function

        Public Overrides Function GetHashCode() As Integer
            ' Uses the same three fields as Equals, so equal constraints always hash alike.
            Return HashCode.Combine(Kind, Target, Influence)
        End Function

    End Class

End Namespace
