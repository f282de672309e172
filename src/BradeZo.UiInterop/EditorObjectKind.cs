namespace BradeZo.UiInterop;

/// <summary>
/// The Kind of an <see cref="EditorSceneObject"/>: a light's own kind, as its first value holds
/// it (Point 0, Spot 1, Sun 2), or 3 for a camera.
/// </summary>
public static class EditorObjectKind
{
    public const int Point = 0;
    public const int Spot = 1;
    public const int Sun = 2;
    public const int Camera = 3;
}
