/*
 * Immutable record carrying a path's points, kind, closed flag and tool.
 */
using System.Text.Json.Serialization;

namespace BradeZo.UiInterop;

public sealed record EditorSlicePath(float[] Points, int Kind, bool Closed)
{
    public int Tool { get; init; }
}
