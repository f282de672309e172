// Replacement for the SdfKit package, which no registry serves: only the members BradeZo calls,
// written from its calls. Distances are exact signed distances; colour is carried in xyz.
using System.Numerics;

namespace SdfKit;

/// <summary>A signed distance function: xyz is the colour at p, w the distance.</summary>
public delegate Vector4 SdfFunc(Vector3 p);

public static class SdfFuncs
{
    public static SdfFunc Sphere(float radius) => p => new Vector4(Vector3.One, p.Length() - radius);

    public static SdfFunc Box(Vector3 halfExtents) => p =>
    {
        var q = Vector3.Abs(p) - halfExtents;
        return new Vector4(Vector3.One, Vector3.Max(q, Vector3.Zero).Length() + MathF.Min(MathF.Max(q.X, MathF.Max(q.Y, q.Z)), 0f));
    };
}

public static class SdfFuncEx
{
    public static SdfFunc WithColor(this SdfFunc sdf, Vector3 color) => p => new Vector4(color, sdf(p).W);
}

/// <summary>A field evaluated over a batch of points.</summary>
public sealed class Sdf(SdfFunc func)
{
    public void Invoke(Memory<Vector3> points, Memory<Vector4> results)
    {
        var input = points.Span;
        var output = results.Span;
        for (var i = 0; i < input.Length; i++) output[i] = func(input[i]);
    }
}

public static class Sdfs
{
    /// <summary>A cylinder along Y of the given radius and half height.</summary>
    public static Sdf Cylinder(float radius, float halfHeight) => new(p =>
    {
        var d = Vector2.Abs(new Vector2(new Vector2(p.X, p.Z).Length(), p.Y)) - new Vector2(radius, halfHeight);
        return new Vector4(Vector3.One, Vector2.Max(d, Vector2.Zero).Length() + MathF.Min(MathF.Max(d.X, d.Y), 0f));
    });
}
