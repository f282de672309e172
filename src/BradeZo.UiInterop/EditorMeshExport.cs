/*
 * Groups mesh export settings in one immutable record whose positional parameters and init-only
 * properties carry defaults, so callers set only what differs.
 */
namespace BradeZo.UiInterop;

public sealed record EditorMeshExport(
    string Extension,
    int Resolution = 64,
    int FeatureDetail = 4,
    float AngleToleranceDegrees = 17f,
    int SeamRelaxation = 4)
{
    /// <summary>
    /// Members without an initializer, like this one, default to zero or false.
    /// </summary>
    public float MaxEdge { get; init; }
    public int Chunks { get; init; }
    public int SeedsPerChunk { get; init; } = 24;
    public int Threads { get; init; }
    public int MaxHoleEdges { get; init; } = 64;
    public float SeedCell { get; init; }
    public bool RemeshThin { get; init; }
    public int Method { get; init; }
}
