Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Shapes

Namespace Views.ToolPanels
    ''' <summary>
    ''' Lightweight visual preview for primitive creation. Renders a scaled
    ''' sphere/box/cylinder silhouette.
    ''' </summary>
    Public Class PrimitivePreviewControl
        Inherits UserControl

        ''' <summary>
        ''' The three canvases are created in the constructor before the SizeChanged and
        ''' DataContextChanged handlers are attached, so the redraw methods can use them without
        ''' further checks.
        ''' </summary>
        Private ReadOnly _root As StackPanel
        Private ReadOnly _sphereCanvas As Canvas
        Private ReadOnly _boxCanvas As Canvas
        Private ReadOnly _cylCanvas As Canvas

        Public Sub New()
            _root = New StackPanel With {.Orientation = Orientation.Vertical}
            _root.Children.Add(New TextBlock With {.Text = "Preview", .FontWeight = FontWeights.Bold, .Margin = New Thickness(0, 0, 0, 4)})

            ' CreateSection appends to _root as it builds, so these calls set the top-to-bottom
            ' order of the sections.
            _sphereCanvas = CreateSection("Sphere")
            _boxCanvas = CreateSection("Box")
            _cylCanvas = CreateSection("Cylinder")

            Content = _root

            ' Only a minimum height is set, so the control grows to fit the three sections.
            MinHeight = 120

            AddHandler SizeChanged, AddressOf OnSizeChanged
            AddHandler DataContextChanged, AddressOf OnDataContextChanged
        End Sub

        Private Function CreateSection(title As String) As Canvas
            Dim sectionPanel As New StackPanel With {.Orientation = Orientation.Vertical, .Margin = New Thickness(0, 4, 0, 4)}
            sectionPanel.Children.Add(New TextBlock With {.Text = title, .Margin = New Thickness(0, 0, 0, 2)})

            ' Wrap the preview in a border that adapts to the user's light/dark theme.
            Dim sectionCanvas As New Canvas With {.Background = Brushes.Transparent, .Height = 30}
            ' Resolve theme-aware brushes at runtime so they adapt to light/dark themes.
            Dim boundBg = TryCast(TryFindResource("MaterialDesignBackground"), Brush)
            Dim boundBorder = TryCast(TryFindResource("MaterialDesignDivider"), Brush)

            Dim frame As New Border With {
                .Background = If(boundBg, Brushes.Transparent),
                .BorderBrush = If(boundBorder, Brushes.Gray),
                .BorderThickness = New Thickness(1),
                .CornerRadius = New CornerRadius(4),
                .Padding = New Thickness(0)
            }
            frame.Child = sectionCanvas
            sectionPanel.Children.Add(frame)

            _root.Children.Add(sectionPanel)

            Return sectionCanvas
        End Function

        ' When the datacontext (our VM) changes, hook property changed notifications
        ' so we can redraw immediately when properties change.
        Private Sub OnDataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs)
            ' Unhook previous INotifyPropertyChanged (if any)
            Dim oldObj = TryCast(e.OldValue, INotifyPropertyChanged)
            ' Detach from the old view model so its property changes stop redrawing this control
            ' and it no longer holds a reference to it.
            If oldObj IsNot Nothing Then RemoveHandler oldObj.PropertyChanged, AddressOf VmOnPropertyChanged

            ' Hook new
            Dim newObj = TryCast(e.NewValue, INotifyPropertyChanged)
            If newObj IsNot Nothing Then AddHandler newObj.PropertyChanged, AddressOf VmOnPropertyChanged

            ' Perform an initial redraw for the new DataContext
            RedrawAll()
        End Sub

        Private Sub VmOnPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
            ' Any property change - simply redraw. The view is lightweight to update.
            RedrawAll()
        End Sub

        Private Sub OnSizeChanged(sender As Object, e As SizeChangedEventArgs)
            RedrawAll()
        End Sub

        Private Sub RedrawAll()
            ' Returns early if the canvases are not built yet.
            If _sphereCanvas Is Nothing Then Return
            RedrawSphere()
            RedrawBox()
            RedrawCylinder()
        End Sub

        Private Sub RedrawSphere()
            ' Clear before drawing, or each redraw would stack another outline on the old ones.
            _sphereCanvas.Children.Clear()

            ' Obtain available width so circle is centred
            Dim w = Math.Max(ActualWidth - 20, 10)
            ' A drawing height of 28 inside the 30-pixel canvas puts the vertical centre at 14.
            Dim h = 28.0

            ' Scale preview units so a 1 unit radius occupies a reasonable portion of the preview.
            Dim previewUnitsPerCanon = 1.0
            ' Scale is clamped to the range 10 to 80 pixels per unit, and is also limited so the
            ' diameter fits the drawing height. At ActualWidth 100, w = 80 and 80 / 2.5 = 32,
            ' which the height limit reduces to 28 / 2 = 14.
            Dim scale = Math.Max(10.0, Math.Min(Math.Min(w / Math.Max(0.001, previewUnitsPerCanon * 2.5), h / (previewUnitsPerCanon * 2)), 80.0))

            Dim visualRadius = previewUnitsPerCanon * scale
            Dim cx = w / 2
            Dim cy = h / 2

            ' Draw the sphere outline (circle).
            Dim circle As New Ellipse With {
                .Width = visualRadius * 2,
                .Height = visualRadius * 2
            }
            circle.Stroke = Brushes.CornflowerBlue
            circle.StrokeThickness = 2

            ' Offset by the radius so the ellipse's centre, not its corner, lands on (cx, cy).
            Canvas.SetLeft(circle, cx - visualRadius)
            Canvas.SetTop(circle, cy - visualRadius)
            _sphereCanvas.Children.Add(circle)
        End Sub

        Private Sub RedrawBox()
            _boxCanvas.Children.Clear()

            Dim w = Math.Max(ActualWidth - 20, 10)
            Dim h = 28.0

            ' Choose preview units per canonical unit (visual scale)
            Dim previewUnitsPerCanon = 1.0
            ' Canonical box size is 1x1x1
            Dim canonExtent = previewUnitsPerCanon

            ' Determine pixel scale, limited so the box fits the drawing height
            Dim scale = Math.Max(10.0, Math.Min(Math.Min(w / Math.Max(0.001, canonExtent * 2.5), h / canonExtent), 80.0))

            Dim visWidth = Math.Max(1.5, previewUnitsPerCanon * scale)
            Dim visHeight = Math.Max(1.5, previewUnitsPerCanon * scale)
            Dim cx = w / 2
            Dim cy = h / 2

            Dim rect As New Rectangle With {
                .Width = visWidth,
                .Height = visHeight
            }
            rect.Stroke = Brushes.Orange
            rect.StrokeThickness = 2
            ' Subtract half the size so the rectangle is centred on (cx, cy).
            Canvas.SetLeft(rect, cx - visWidth / 2)
            Canvas.SetTop(rect, cy - visHeight / 2)
            _boxCanvas.Children.Add(rect)
        End Sub

        Private Sub RedrawCylinder()
            _cylCanvas.Children.Clear()

            Dim w = Math.Max(ActualWidth - 20, 10)
            Dim h = 28.0
            ' Canonical cylinder radius 1.0 and height 2.0
            Dim cylRadius = 1.0
            Dim cylHeight = 2.0
            ' Fit the larger of the diameter (2) and the height (2), so both dimensions fit the
            ' same scale. With w = 200, 200 / (2 * 2.5) gives 40, which the height limit reduces
            ' to 28 / 2 = 14 pixels per unit.
            Dim fitExtent = Math.Max(cylRadius * 2.0, cylHeight)

            Dim scale = Math.Max(10.0, Math.Min(Math.Min(w / Math.Max(0.001, fitExtent * 2.5), h / fitExtent), 80.0))

            ' visRadius is the radius in pixels; the rectangle below doubles it to span the full
            ' diameter.
            Dim visRadius = Math.Max(1.0, cylRadius * scale)
            Dim visHeight = Math.Max(1.5, cylHeight * scale)
            Dim cx = w / 2
            Dim cy = h / 2

            ' Draw simple side-profile rectangle of the cylinder (width/height) using scaled pixels
            Dim rect As New Rectangle With {.Width = visRadius * 2, .Height = visHeight}
            rect.Stroke = Brushes.MediumSeaGreen
            rect.StrokeThickness = 2
            ' Uses rect.Width, the doubled width, so the profile is centred horizontally.
            Canvas.SetLeft(rect, cx - rect.Width / 2)
            Canvas.SetTop(rect, cy - rect.Height / 2)
            _cylCanvas.Children.Add(rect)
        End Sub

    End Class
End Namespace
