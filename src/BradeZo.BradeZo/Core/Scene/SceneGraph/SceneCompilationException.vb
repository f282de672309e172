' Reports a scene compilation failure, prefixing the message with the node's name and id, and
' keeps NodeId, which is Guid.Empty when there is no node.
Namespace Core.Scene.SceneGraph

Public NotInheritable Class SceneCompilationException
    Inherits Exception

    Public Sub New(ByVal node As SceneNode, ByVal message As String)
        MyBase.New(String.Format("{0} ({1}): {2}", If(node?.Name, "Scene"), node?.NodeId, message))
        Me.NodeId = If(node Is Nothing, Guid.Empty, node.NodeId)
    End Sub

    Public ReadOnly Property NodeId As Guid

End Class
End Namespace
