' Declares an empty public class inside the Core.Viewport.Controls namespace.
Namespace Core.Viewport.Controls
    Public Class _NamespaceMarker
    End Class
End Namespace
