// Plain stand-in for HelixToolkit.Wpf, which no registry serves here: only the members BradeZo's
// SdfViewportControl uses, written from its calls. The viewport hosts a WPF Viewport3D with no
// navigation of its own; the manipulator is a plain visual that holds its settings.
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media.Media3D;

namespace HelixToolkit.Wpf;

public class HelixViewport3D : Control
{
    public static readonly RoutedEvent CameraChangedEvent = EventManager.RegisterRoutedEvent(
        nameof(CameraChanged), RoutingStrategy.Bubble, typeof(RoutedEventHandler), typeof(HelixViewport3D));

    private readonly Viewport3D _viewport = new();

    public HelixViewport3D()
    {
        Template = new ControlTemplate(typeof(HelixViewport3D)) { VisualTree = new FrameworkElementFactory(typeof(ContentPresenter)) };
        AddVisualChild(_viewport);
    }

    /// <summary>
    /// These flags are only stored and nothing here reads them, while Helix Toolkit's viewport
    /// shows a coordinate system, view cube, camera info, triangle count or frame rate for each
    /// flag set.
    /// </summary>
    public bool ShowCoordinateSystem { get; set; }
    public bool ShowViewCube { get; set; }
    public bool ShowCameraInfo { get; set; }
    public bool ShowTriangleCountInfo { get; set; }
    public bool ShowFrameRate { get; set; }

    public Camera Camera
    {
        get => _viewport.Camera;
        set
        {
            _viewport.Camera = value;
            RaiseEvent(new RoutedEventArgs(CameraChangedEvent, this));
        }
    }

    public Visual3DCollection Children => _viewport.Children;

    public event RoutedEventHandler CameraChanged
    {
        add => AddHandler(CameraChangedEvent, value);
        remove => RemoveHandler(CameraChangedEvent, value);
    }

    protected override int VisualChildrenCount => 1;

    protected override System.Windows.Media.Visual GetVisualChild(int index) => _viewport;

    protected override Size ArrangeOverride(Size finalSize)
    {
        _viewport.Arrange(new Rect(finalSize));
        return finalSize;
    }
}

public class CombinedManipulator : ModelVisual3D
{
    public bool CanTranslateX { get; set; }
    public bool CanTranslateY { get; set; }
    public bool CanTranslateZ { get; set; }
    public bool CanRotateX { get; set; }
    public bool CanRotateY { get; set; }
    public bool CanRotateZ { get; set; }
    public double Diameter { get; set; }
    public Transform3D? TargetTransform { get; set; }
}
