/*
 * Checks bake settings and turns a model's bounding box into an orthographic camera frame for a
 * bake. BakeSettings.Checked rejects out-of-range values and returns a copy, and BakeFrame.Create
 * calls it without requiring any selected image before working out the view axis, the framed
 * half-height with margin, the near and far planes and the camera position. Create throws
 * InvalidOperationException for bounds that carry a diagnostic, are non-finite, inverted or
 * degenerate, or lie too far from the origin for float precision at the chosen resolution.
 * BakeResult holds the manifest path, image list and world size of a bake.
 */
using System;
using System.Collections.Generic;
using System.Numerics;

namespace BradeZo.UiInterop;

/// <summary>User settings for one baking pass.</summary>
public sealed record BakeSettings
{
    /// <summary>Direction from which the front of the selected object is seen.</summary>
    public BakeAxis Axis { get; set; } = BakeAxis.NegativeZ;

    /// <summary>Members of the current model become one front surface when true.</summary>
    public bool EntireScene { get; set; }

    /// <summary>Width of every generated map in pixels.</summary>
    public int Width { get; set; } = 1024;

    /// <summary>Height of every generated map in pixels.</summary>
    public int Height { get; set; } = 1024;

    /// <summary>Percentage of output height reserved outside the UV rectangle.</summary>
    public float Margin { get; set; } = 5f;

    /// <summary>1, 2 or 4 samples per axis of each sensor pixel.</summary>
    public int SamplesPerAxis { get; set; } = 2;

    /// <summary>Pixels of outward chart flooding before the UV edge.</summary>
    public int EdgePadding { get; set; } = 4;

    /// <summary>Store green as down instead of up.</summary>
    public bool DirectXNormals { get; set; }

    /// <summary>Replace an existing manifest instead of allocating the next pair.</summary>
    public bool Overwrite { get; set; }

    /// <summary>Maximum occlusion reach.</summary>
    public float OcclusionDistance { get; set; }

    /// <summary>User-selected stream textures.</summary>
    public BakeMaps Maps { get; set; } =
        BakeMaps.BaseColor | BakeMaps.Normal | BakeMaps.Orm | BakeMaps.Height | BakeMaps.Sprite;

    /// <summary>
    /// Throws ArgumentException at the first failing rule and otherwise returns a shallow copy made
    /// with a `with` expression. Because &amp;&amp; binds tighter than ||, requireImages only
    /// relaxes the empty-Maps test, and flags outside the low nine bits are refused either way.
    /// </summary>
    public BakeSettings Checked(bool requireImages = true)
    {
        if (!Enum.IsDefined(Axis)) {
            throw new ArgumentException("Choose one of the six bake axes.");
        }
        if (Width is < 16 or > 4096 || Height is < 16 or > 4096) {
            throw new ArgumentException("Bake dimensions must be between 16 and 4096 pixels.");
        }
        if (!float.IsFinite(Margin) || Margin is < 0 or > 40) {
            throw new ArgumentException("The frame margin must be between 0 and 40 percent.");
        }
        // The value is squared per pixel, so 1, 2 and 4 give the 1, 4 or 16 samples named in the
        // message.
        if (SamplesPerAxis is not (1 or 2 or 4)) {
            throw new ArgumentException("Choose 1, 4 or 16 antialiasing samples.");
        }
        if (EdgePadding is < 0 or > 16) {
            throw new ArgumentException("Edge padding must be between 0 and 16 pixels.");
        }
        if (!float.IsFinite(OcclusionDistance) || OcclusionDistance < 0) {
            throw new ArgumentException("AO reach must be finite and non-negative.");
        }
        if (requireImages && Maps == 0 || ((int)Maps & ~0x1FF) != 0) {
            throw new ArgumentException("Choose at least one bake image.");
        }
        return this with { };
    }

    /// <summary>
    /// True when the packed ORM image or any of its three single channels is selected.
    /// </summary>
    public bool NeedsOrm =>
        (Maps & (BakeMaps.Orm | BakeMaps.Occlusion | BakeMaps.Roughness | BakeMaps.Metallic)) != 0;
}

/// <summary>
/// A symmetric orthographic view that frames the selected model's bounds for a bake.
/// </summary>
public sealed record BakeFrame
{
    public required Vector3 Minimum { get; init; }
    public required Vector3 Maximum { get; init; }
    public required Vector3 Center { get; init; }
    public required Vector3 Position { get; init; }
    public required Vector3 Forward { get; init; }
    public required Vector3 Right { get; init; }
    public required Vector3 Up { get; init; }
    public required float HalfHeight { get; init; }
    public required float Aspect { get; init; }
    public required float Near { get; init; }
    public required float Far { get; init; }
    public required EditorViewPreset Preset { get; init; }
    /// <summary>
    /// Full view extent in world units; for example, HalfHeight 2 and Aspect 1.5 give (6, 4).
    /// </summary>
    public Vector2 WorldSize => new(2f * HalfHeight * Aspect, 2f * HalfHeight);

    public static BakeFrame Create(EditorBounds bounds, BakeSettings settings)
    {
        bool Finite(Vector3 value) => float.IsFinite(value.X) && float.IsFinite(value.Y) &&
            float.IsFinite(value.Z);

        // Images are not required here because framing only reads the axis, size and margin.
        var checkedSettings = settings.Checked(false);
        if (bounds.Diagnostic.Length != 0) {
            throw new InvalidOperationException(bounds.Diagnostic);
        }
        if (!Finite(bounds.Minimum) || !Finite(bounds.Maximum) ||
            bounds.Minimum.X > bounds.Maximum.X ||
            bounds.Minimum.Y > bounds.Maximum.Y ||
            bounds.Minimum.Z > bounds.Maximum.Z) {
            throw new InvalidOperationException("A bake needs finite model bounds.");
        }

        // Each bound is halved before adding or subtracting, so two huge finite coordinates cannot
        // overflow to infinity.
        var center = bounds.Minimum * .5f + bounds.Maximum * .5f;
        var half = bounds.Maximum * .5f - bounds.Minimum * .5f;
        // The negated test also rejects NaN, and the threshold refuses point-like bounds.
        if (!(half.LengthSquared() > 1e-16f) || !Finite(half)) {
            throw new InvalidOperationException("There is no finite surface to bake.");
        }

        // direction points from the model toward the camera; up is never parallel to it, so the Y
        // axes take Z as up.
        var (direction, up, preset) = checkedSettings.Axis switch {
            BakeAxis.PositiveX => (Vector3.UnitX, Vector3.UnitY, EditorViewPreset.Right),
            BakeAxis.NegativeX => (-Vector3.UnitX, Vector3.UnitY, EditorViewPreset.Left),
            BakeAxis.PositiveY => (Vector3.UnitY, -Vector3.UnitZ, EditorViewPreset.Top),
            BakeAxis.NegativeY => (-Vector3.UnitY, Vector3.UnitZ, EditorViewPreset.Bottom),
            BakeAxis.PositiveZ => (Vector3.UnitZ, Vector3.UnitY, EditorViewPreset.Back),
            _ => (-Vector3.UnitZ, Vector3.UnitY, EditorViewPreset.Front)
        };

        var forward = -direction;
        // For NegativeZ, forward is +Z and up is +Y, so right is -X.
        var right = Vector3.Cross(forward, up);
        var aspect = (float)checkedSettings.Width / checkedSettings.Height;
        // Half-extents along up and along right, with the width divided by the aspect so that both
        // fit; half (2, 1, z) at aspect 2 gives max(1, 1) = 1.
        var visible = Math.Max(
            Vector3.Dot(Vector3.Abs(up), half),
            Vector3.Dot(Vector3.Abs(right), half) / aspect);
        // The margin is taken on both sides: 5 percent divides by 0.9, so 1 becomes about 1.11,
        // and the 40 percent limit keeps the divisor at 0.2 or more.
        var halfHeight = visible / (1f - 2f * checkedSettings.Margin / 100f);
        // Keeps a positive half-height when the bounds have no extent across the view, such as a
        // flat card seen edge-on.
        halfHeight = Math.Max(halfHeight, half.Length() * 1e-5f);
        var extentOnAxis = Vector3.Dot(Vector3.Abs(direction), half);
        var relativeSlack = Math.Max(half.Length() * 0.05f, 1e-3f);
        // The camera sits one slack beyond the front face, so the near plane at slack lies on that
        // face and far reaches one slack past the back face.
        var distance = extentOnAxis + relativeSlack;
        var near = relativeSlack;
        var far = 2f * relativeSlack + Math.Max(2f * extentOnAxis, relativeSlack * 1e-3f);
        var position = center + direction * distance;
        // Catches overflow from the sums above for extremely large bounds.
        if (!Finite(position) || !float.IsFinite(far) || !float.IsFinite(halfHeight)) {
            throw new InvalidOperationException("The model is too large to bake.");
        }

        // Far from the origin, float32 positions become too coarse for the sensor's
        // resolution; such a model is refused instead of being baked with smeared samples.
        const float pixelFraction = .25f;
        var originError = Math.Max(
            Math.Abs(center.X), Math.Max(Math.Abs(center.Y), Math.Abs(center.Z))) *
            1.19209290e-7f;
        // A quarter of one pixel's world height; with HalfHeight 1 and Height 1024 this is about
        // 0.00049, so a center coordinate beyond roughly 4096 is refused.
        var requiredResolution = Math.Max(
            2f * halfHeight / checkedSettings.Height * pixelFraction,
            1e-7f);
        if (originError > requiredResolution) {
            throw new InvalidOperationException(
                "Move the model nearer the origin to bake at this resolution.");
        }

        return new BakeFrame {
            Minimum = bounds.Minimum,
            Maximum = bounds.Maximum,
            Center = center,
            Position = position,
            Forward = forward,
            Right = right,
            Up = up,
            HalfHeight = halfHeight,
            Aspect = aspect,
            Near = near,
            Far = far,
            Preset = preset
        };
    }
}

/// <summary>
/// Outcome of a finished bake, returned as a record.
/// </summary>
public sealed record BakeResult(
    string ManifestPath,
    IReadOnlyList<string> Images,
    Vector2 WorldSize);
