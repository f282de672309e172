namespace BradeZo.UiInterop;

/// <summary>
/// Which orthographic view the user picked.
/// </summary>
public enum EditorViewPreset
{
    /// <summary>
    /// Values are 0 to 5 in declaration order; reordering changes any stored number.
    /// </summary>
    Front, Back, Left, Right, Top, Bottom,
}
