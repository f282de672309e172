/*
 * Holds minimum and maximum corner vectors plus a diagnostic text that is empty by default.
 */
using System.Numerics;

namespace BradeZo.UiInterop;

public sealed record EditorBounds(Vector3 Minimum, Vector3 Maximum, string Diagnostic = "");
