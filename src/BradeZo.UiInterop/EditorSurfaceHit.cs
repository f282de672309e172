/*
 * Reports whether a surface was hit, together with the three-dimensional point.
 */
using System.Numerics;

namespace BradeZo.UiInterop;

public sealed record EditorSurfaceHit(bool Hit, Vector3 Point);
