/*
 * Immutable records that carry editor data: scene objects, camera dolly paths, pick requests, text
 * settings and sweep shapes. EditorDolly can derive its per-point times from the distance along
 * its path.
 */
using System;
using System.Numerics;

namespace BradeZo.UiInterop;

public sealed record EditorSceneObject(
    Guid Id,
    string Name,
    int Kind,
    Vector3 Position,
    Vector3 Direction,
    Vector3 Up,
    bool Selected,
    float[] Values
);

public sealed record EditorDolly(
    Vector3[] Points,
    float[] Times,
    float[] Holds,
    int Ease = 1
)
{
    public float Start => Times.Length > 0 ? Times[0] : 0;
    /// <summary>
    /// The last hold is added only when Holds matches Times in length. An empty Times gives 0.
    /// </summary>
    public float End => Times.Length > 0 ? Times[^1] + (Holds.Length == Times.Length ? Holds[^1] : 0) : 0;

    public static EditorDolly Even(Vector3[] points, float start, float end, int ease = 1)
    {
        var times = new float[points.Length];
        float total = 0;
        for (int i = 1; i < points.Length; i++) total += Vector3.Distance(points[i - 1], points[i]);
        float accumulated = 0;
        for (int i = 0; i < points.Length; i++)
        {
            if (i > 0) accumulated += Vector3.Distance(points[i - 1], points[i]);
            // Times follow the distance travelled. For example, points at x=0, 1 and 3 with start
            // 0 and end 6 give times 0, 2 and 6. If every point coincides, the total is 0, so the
            // first point gets start and the rest get end.
            times[i] = total > 0 ? start + (end - start) * accumulated / total : i == 0 ? start : end;
        }
        // Every hold starts at zero.
        return new EditorDolly(points, times, new float[points.Length], ease);
    }
}

public sealed record EditorPickRequest(
    int X,
    int Y,
    object SceneIdentity,
    Guid Revision
);

public sealed record EditorText(
    string Text,
    string Font,
    float Size,
    float Depth,
    bool Bold,
    bool Italic,
    int Alignment
);

public sealed record EditorSweep(
    float[] Profile,
    Vector3[] Path,
    float Strength = 0.75f,
    float Scale = 1
)
{
    /// <summary>
    /// These optional arrays default to empty rather than null.
    /// </summary>
    public float[] PointScales { get; init; } = Array.Empty<float>();
    public float[][] Sections { get; init; } = Array.Empty<float[]>();
    public float[] Inner { get; init; } = Array.Empty<float>();
    public float[] Twists { get; init; } = Array.Empty<float>();
}
