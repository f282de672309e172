Imports System.Windows.Controls

Namespace Core.Viewport.Controls
''' <summary>
''' Placeholder control that keeps the HelixSdfViewportControl type name
''' available; it shows an empty transparent grid.
''' </summary>
Public Class HelixSdfViewportControl
    Inherits UserControl

    Public Sub New()
        MyBase.New()
        ' A Transparent background, unlike a null one, keeps the empty area hit-testable for mouse
        ' input.
        Me.Content = New Grid() With {
            .Background = System.Windows.Media.Brushes.Transparent
        }
    End Sub

End Class
End Namespace
