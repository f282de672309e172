using System.Numerics;

namespace BradeZo.UiInterop;

/// <summary>
/// A starting outline for the custom shape builder, its points laid out at a half-width of one.
/// A smooth template is drawn as curves through its points with the given strength.
/// </summary>
public sealed record ProfileTemplate(string Group, string Name, Vector2[] Points, bool Smooth = false, float Strength = .75f)
{
    /// <summary>The points scaled to a half-width of <paramref name="size"/>.</summary>
    public IEnumerable<Vector2> At(float size) => Points.Select(point => point * size);
}

/// <summary>The builder's templates, with their groups in menu order.</summary>
public static class ProfileTemplates
{
    public static readonly string[] Groups = { "Shapes", "Curves", "Sections" };

    /// <summary>
    /// Corners on the unit circle, the first straight up, going anticlockwise; with an inner
    /// radius every other corner is drawn in to it, which makes a star.
    /// </summary>
    static Vector2[] Ring(int corners, float inner = 1f) => Enumerable.Range(0, corners)
        .Select(index => new Vector2(-MathF.Sin(MathF.Tau * index / corners), MathF.Cos(MathF.Tau * index / corners)) * (index % 2 == 1 ? inner : 1f))
        .ToArray();

    static Vector2[] Points(params float[] xy) => Enumerable.Range(0, xy.Length / 2).Select(index => new Vector2(xy[2 * index], xy[2 * index + 1])).ToArray();

    public static readonly ProfileTemplate[] All =
    {
        new("Shapes", "Square", Points(-1, -1, 1, -1, 1, 1, -1, 1)),
        new("Shapes", "Triangle", Ring(3)),
        new("Shapes", "Hexagon", Ring(6)),
        new("Shapes", "Octagon", Ring(8)),
        new("Shapes", "Star", Ring(10, .45f)),
        new("Curves", "Circle", Ring(8), true, 1f),
        new("Curves", "Rounded square", Points(-1, -1, 1, -1, 1, 1, -1, 1), true, .35f),
        new("Curves", "Drop", Points(0, 1, -.7f, -.2f, 0, -.9f, .7f, -.2f), true),
        new("Curves", "Flower", Ring(12, .6f), true),
        new("Sections", "L angle", Points(-1, -1, 1, -1, 1, -.6f, -.6f, -.6f, -.6f, 1, -1, 1)),
        new("Sections", "T beam", Points(-.2f, -1, .2f, -1, .2f, .6f, 1, .6f, 1, 1, -1, 1, -1, .6f, -.2f, .6f)),
        new("Sections", "I beam", Points(-1, -1, 1, -1, 1, -.7f, .2f, -.7f, .2f, .7f, 1, .7f, 1, 1, -1, 1, -1, .7f, -.2f, .7f, -.2f, -.7f, -1, -.7f)),
        new("Sections", "Channel", Points(-1, -1, 1, -1, 1, -.6f, -.6f, -.6f, -.6f, .6f, 1, .6f, 1, 1, -1, 1)),
        new("Sections", "Arrow", Points(-1, -.3f, .3f, -.3f, .3f, -.8f, 1, 0, .3f, .8f, .3f, .3f, -1, .3f)),
    };
}
