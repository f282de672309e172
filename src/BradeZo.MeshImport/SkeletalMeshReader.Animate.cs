using System.Linq;
using System.Numerics;
using Silk.NET.Assimp;

namespace BradeZo.MeshImport;

/// <summary>
/// An animation file's clip alone, sampled to world space per frame at the
/// requested rate. Its skeleton is the source file's own, which need not match
/// the mesh a caller is animating, so these frames stay in the source's node
/// order under the names the source gave them.
/// </summary>
public sealed class ImportedAnimation
{
    /// <summary>Full path of the file this was read from.</summary>
    public string Source { get; init; } = "";

    public string Name { get; init; } = "";

    public float Duration { get; init; }

    public float FramesPerSecond { get; init; }

    public float UnitScale { get; init; } = 1f;

    /// <summary>
    /// Node names in file order, and each node's parent by index into the same
    /// list. The frames below are in this exact order, so a caller can look a
    /// name up once and index a frame's matrices directly.
    /// </summary>
    public string[] NodeNames { get; init; } = Array.Empty<string>();

    public int[] NodeParents { get; init; } = Array.Empty<int>();

    public Matrix4x4[] RestWorld { get; init; } = Array.Empty<Matrix4x4>();

    /// <summary>
    /// World-space node matrices per sampled frame, row-vector convention, in
    /// the file's own units.
    /// </summary>
    public Matrix4x4[][] Frames { get; init; } = Array.Empty<Matrix4x4[]>();
}
