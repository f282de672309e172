/*
 * Immutable image record whose equality compares Rgba by reference, not pixels.
 */
namespace BradeZo.UiInterop;

public sealed record EditorImage(
    int Width,
    int Height,
    byte[] Rgba);
