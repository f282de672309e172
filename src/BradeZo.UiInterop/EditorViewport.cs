using System;
using System.IO;
using System.Numerics;
using Vortice.Direct3D11;
using Vortice.Mathematics;

namespace BradeZo.UiInterop;

/// <summary>
/// The viewport: its layout beside the scene and inspector panels, its display options, and the
/// orbit camera it is drawn through.
/// </summary>
public sealed class EditorViewport
{
    public const int SceneLighting = 5;
    public const int DefaultLighting = 2;
    public const int DefaultPreview = 3;
    public const int DefaultEditQuality = 1;

    public const float MinimumAssetsHeight = 110f;
    public const float MaximumAssetsHeight = 2000f;
    public const float DefaultAssetsHeight = 170f;
    public const float MinimumTimelineHeight = 76f;
    public const float MaximumTimelineHeight = 4000f;
    public const float MinimumViewHeight = 160f;
    public const float DefaultUnitScale = 10f;
    public const int GridMajor = 10;

    public static void Clear(ID3D11DeviceContext context, ID3D11RenderTargetView target) =>
        context.ClearRenderTargetView(target, new Color4(0.08f, 0.09f, 0.1f, 1f));

    /// <summary>Clears the target to transparent black.</summary>
    public static void ClearToZero(ID3D11DeviceContext context, ID3D11RenderTargetView target) =>
        context.ClearRenderTargetView(target, new Color4(0f, 0f, 0f, 0f));

    /// <summary>Puts the side panels back to their default widths and shows both.</summary>
    public void ResetWorkspace()
    {
        SceneWidth = 220f;
        InspectorWidth = 320f;
        ShowScene = ShowInspector = true;
    }

    public Vector2 Origin { get; private set; }
    public Vector2 Size { get; private set; } = Vector2.One;
    public Vector3 Target { get; private set; }
    public float SceneWidth { get; set; } = 220f;
    public float InspectorWidth { get; set; } = 320f;
    public float RightWidth { get; private set; }
    public bool ShowScene { get; set; } = true;
    public bool ShowInspector { get; set; } = true;
    public bool Orthographic { get; private set; } = false;

    public int Lighting { get; set; } = DefaultLighting;
    public int Preview { get; set; } = DefaultPreview;

    /// <summary>0 Full through 3 Low.</summary>
    public int EditQuality { get; set; } = DefaultEditQuality;

    public bool ShowGrid { get; set; } = true;

    /// <summary>Whether the asset strip is visible at all.</summary>
    public bool ShowAssets { get; set; } = false;
    public float AssetsHeight { get; set; } = DefaultAssetsHeight;
    public float TimelineHeight { get; set; }

    /// <summary>Where the assets strip's own folder starts: the documents folder's own
    /// "BradeZo/Assets" subfolder.</summary>
    public static string DefaultAssetFolder => Path.Combine(
        System.Environment.GetFolderPath(System.Environment.SpecialFolder.MyDocuments),
        "BradeZo", "Assets");

    public string UserAssetFolder =>
        string.IsNullOrWhiteSpace(AssetFolder) ? DefaultAssetFolder : AssetFolder;
    public string AssetFolder { get; set; } = "";
    public float AssetsStripHeight { get; private set; }

    /// <summary>Millimetres per scene unit.</summary>
    public float UnitScale { get; set; } = DefaultUnitScale;

    /// <summary>
    /// Sets the grid spacing to the power of ten just below an eighth of the view distance in
    /// millimetres. For example, distance 5.22 with UnitScale 10 gives 6.53 mm, then log10 0.81,
    /// floor 0, and a 1 mm step. The 1e-6 floor keeps Log10 away from zero and negative input.
    /// </summary>
    public float GridStepMillimetres => MathF.Pow(10f,
        MathF.Floor(MathF.Log10(Math.Max(_distance * UnitScale / 8f, 1e-6f))));

    /// <summary>
    /// Converts the millimetre step back to scene units. For example, 1 mm at 10 mm per unit gives
    /// 0.1 units.
    /// </summary>
    public float GridStep => GridStepMillimetres / UnitScale;
    public bool Snap { get; set; } = false;

    /// <summary>The move snap in millimetres; zero uses the grid step.</summary>
    public float SnapMove { get; set; } = 0f;

    /// <summary>
    /// Uses the user's move snap when it is positive, and otherwise follows the grid. The result is
    /// always in scene units.
    /// </summary>
    public float SnapMoveUnits => (SnapMove > 0 ? SnapMove : GridStepMillimetres) / UnitScale;

    /// <summary>The rotation snap in degrees and the scale snap.</summary>
    public float SnapAngle { get; set; } = 15f;
    public float SnapScale { get; set; } = 0.1f;

    public static readonly string[] LightingModes = new[]
    {
        "Directional", "Two-point", "Three-point", "Studio", "Headlight", "Scene lights",
    };

    public static readonly string[] PreviewModes = new[]
    {
        "Flat", "Shaded", "Textured", "PBR", "Normals", "Cost",
    };

    public static readonly string[] PreviewHints = new[]
    {
        "Each surface's own colour: no light, no textures.",
        "Colours under the lighting: no textures, no metal or shine.",
        "Colour textures under the lighting: no other maps, no metal or shine.",
        "Everything: all texture maps, metal, roughness, reflection and glow.",
        "The surface direction as a colour.",
        "What each pixel costs to draw, from blue (little) to red.",
    };

    public static readonly string[] EditQualities = new[]
    {
        "Full", "High", "Medium", "Low",
    };

    /// <summary>The scale each edit quality stands for, in the order of
    /// <see cref="EditQualities"/>.</summary>
    public static readonly float[] EditQualityScales = new[]
    {
        1f,
        0.75f,
        0.5f,
        0.3f,
    };

    /// <summary>
    /// Clamps EditQuality, so out-of-range values pick Full or Low instead of throwing
    /// IndexOutOfRange.
    /// </summary>
    public float EditQualityScale => EditQualityScales[Math.Clamp(EditQuality, 0, EditQualityScales.Length - 1)];

    public bool ShowBounds { get; set; }

    private float _yaw;
    /// <summary>
    /// Places the default camera at yaw 0, pitch about 0.29 rad, and distance about 5.22. Through
    /// Position this puts the eye at target plus (0, 1.5, -5).
    /// </summary>
    private float _pitch = MathF.Atan2(1.5f, 5f);
    private float _distance = MathF.Sqrt(5f * 5f + 1.5f * 1.5f);
    private Vector3 _up = Vector3.UnitY;
    /// <summary>
    /// Splits the window into the scene panel, the viewport, the inspector and the asset strip. It
    /// must run before Contains, Projection, Pan or any framing code reads Size or Origin. For
    /// example, at 1600x900 with defaults the left panel is 220 wide, the right panel 320, the top
    /// edge 78, the content height 784, and the viewport 1060x784. If the asset strip is shown, 170
    /// is taken from that height, leaving 614.
    /// </summary>
    public void Layout(float width, float height)
    {
        // Clamps the stored width to 140-480, then caps it at 30% of the window. SceneWidth itself
        // is left unchanged, so the panel grows back when the window widens.
        float leftWidth = ShowScene
            ? Math.Min(Math.Clamp(SceneWidth, 140f, 480f), width * 0.3f) : 0f;
        RightWidth = ShowInspector
            ? Math.Min(Math.Clamp(InspectorWidth, 260f, 600f), width * 0.4f) : 0f;
        // Reserves 78 px at the top for bars, clamped so a window shorter than that still yields a
        // non-negative origin.
        Origin = new Vector2(leftWidth, Math.Min(78f, Math.Max(0f, height - 1f)));
        // Subtracts 38 px for the bottom bar.
        float contentHeight = Math.Max(0f, height - Origin.Y - 38f);
        // Never lets the strip take more than half the content or more than leaves
        // MinimumViewHeight for the view, whichever allows more.
        AssetsStripHeight = ShowAssets
            ? Math.Min(Math.Clamp(AssetsHeight, MinimumAssetsHeight, MaximumAssetsHeight), Math.Max(contentHeight * 0.5f, contentHeight - MinimumViewHeight))
            : 0f;
        // Keeps both sides at least 1, so the Size.X / Size.Y aspect in Projection and TryFrame
        // never divides by zero.
        Size = new Vector2(Math.Max(1f, width - leftWidth - RightWidth), Math.Max(1f, contentHeight - AssetsStripHeight));
    }

    /// <summary>
    /// Treats the bounds as half-open, so a point on the right or bottom edge lies outside.
    /// </summary>
    public bool Contains(Vector2 point) =>
        point.X >= Origin.X && point.Y >= Origin.Y &&
        point.X < Origin.X + Size.X && point.Y < Origin.Y + Size.Y;

    /// <summary>The preset the view was last set to, or null once it has been orbited or pointed
    /// freely. <see cref="SetPreset"/> also makes the view orthographic.</summary>
    public EditorViewPreset? ActivePreset { get; private set; }

    /// <summary>The active preset's name or "Free", the projection, and whether snapping is
    /// on.</summary>
    public string ViewLabel =>
        (ActivePreset?.ToString() ?? "Free") + (Orthographic ? " / Orthographic" : " / Perspective")
        + (Snap ? " / Snap" : "");

    /// <summary>The vertical field of view of the perspective projection, in degrees.</summary>
    public float FovDegrees => 60f;

    /// <summary>The vertical half extent a bake frame fits its subject to, or null while the
    /// distance decides it.</summary>
    private float? _framedHalfHeight;

    /// <summary>The distance an orbit after a bake frame pulls back to at least.</summary>
    private float _framedOrbitDistance;

    /// <summary>The vertical half extent an orthographic view covers: the framed one, or what
    /// the perspective view covers at the target's distance.</summary>
    public float OrthographicHalfHeight => _framedHalfHeight
        ?? _distance * MathF.Tan(FovDegrees * MathF.PI / 360f);

    /// <summary>
    /// Returns Vector3.UnitY except in the top and bottom presets, which use -Z and +Z.
    /// </summary>
    public Vector3 Up => _up;

    /// <summary>The camera's own position - the target orbited at the current distance, yaw and
    /// pitch.</summary>
    public Vector3 Position => Target + _distance * new Vector3(
        MathF.Sin(_yaw) * MathF.Cos(_pitch), MathF.Sin(_pitch), -MathF.Cos(_yaw) * MathF.Cos(_pitch));

    public Matrix4x4 View =>
        Matrix4x4.CreateLookAt(Position, Target, _up);

    /// <summary>
    /// Sizes the orthographic width from the half height times the aspect. Both projections clip to
    /// 0.01-1000, so very large scenes clip.
    /// </summary>
    public Matrix4x4 Projection => Orthographic
        ? Matrix4x4.CreateOrthographic(
            2f * OrthographicHalfHeight * Size.X / Size.Y,
            2f * OrthographicHalfHeight,
            0.01f, 1000f)
        : Matrix4x4.CreatePerspectiveFieldOfView(FovDegrees * MathF.PI / 180f, Size.X / Size.Y, 0.01f, 1000f);

    /// <summary>The camera's world matrix: its negated right, up and forward axes and its
    /// position.</summary>
    public Matrix4x4 CameraWorld()
    {
        Vector3 forward = Vector3.Normalize(Target - Position);
        // Degenerates if forward is parallel to _up. Pitch clamps and the preset ups keep the two
        // apart.
        Vector3 right = Vector3.Normalize(Vector3.Cross(forward, _up));
        Vector3 up = Vector3.Cross(right, forward);
        return new Matrix4x4(
            -right.X, -right.Y, -right.Z, 0f,
            up.X, up.Y, up.Z, 0f,
            forward.X, forward.Y, forward.Z, 0f,
            Position.X, Position.Y, Position.Z, 1f);
    }

    /// <summary>Puts the camera at <paramref name="position"/> looking along
    /// <paramref name="direction"/>, upright and in perspective, keeping its distance to the
    /// target.</summary>
    public void LookFrom(Vector3 position, Vector3 direction)
    {
        // Silently ignores a non-finite position or a near-zero direction, leaving the camera
        // unchanged.
        if (!float.IsFinite(position.LengthSquared()) || !(direction.LengthSquared() > 1e-12f))
        {
            return;
        }
        direction = Vector3.Normalize(direction);
        _up = Vector3.UnitY;
        ActivePreset = null;
        Orthographic = false;
        _framedHalfHeight = null;
        // Negates direction.Y because Position offsets the eye along the opposite of the view
        // direction. The inner clamp protects Asin from rounding just past ±1.
        _pitch = Math.Clamp(MathF.Asin(Math.Clamp(-direction.Y, -1f, 1f)), -1.5f, 1.5f);
        // Keeps the previous yaw when looking straight up or down, where Atan2 would be
        // meaningless.
        if (MathF.Abs(direction.X) + MathF.Abs(direction.Z) > 1e-6f)
        {
            _yaw = MathF.Atan2(-direction.X, direction.Z);
        }
        // Solves Position = position for Target at the unchanged distance.
        Target = position - _distance * new Vector3(
            MathF.Sin(_yaw) * MathF.Cos(_pitch), MathF.Sin(_pitch), -MathF.Cos(_yaw) * MathF.Cos(_pitch));
    }

    /// <summary>Switches between perspective and orthographic on its own, dropping any framed
    /// extent.</summary>
    public void SetOrthographic(bool enabled)
    {
        Orthographic = enabled;
        _framedHalfHeight = null;
    }

    public void SetPreset(EditorViewPreset preset)
    {
        _framedHalfHeight = null;
        // Top and Bottom use pitch ±π/2, which is exactly parallel to Y. That is why they swap the
        // up vector to ∓Z.
        var (yaw, pitch, up) = preset switch
        {
            EditorViewPreset.Front => (0f, 0f, Vector3.UnitY),
            EditorViewPreset.Back => (MathF.PI, 0f, Vector3.UnitY),
            EditorViewPreset.Left => (-MathF.PI / 2f, 0f, Vector3.UnitY),
            EditorViewPreset.Right => (MathF.PI / 2f, 0f, Vector3.UnitY),
            EditorViewPreset.Top => (0f, MathF.PI / 2f, -Vector3.UnitZ),
            EditorViewPreset.Bottom => (0f, -MathF.PI / 2f, Vector3.UnitZ),
            _ => throw new ArgumentOutOfRangeException(nameof(preset)),
        };
        _yaw = yaw;
        _pitch = pitch;
        _up = up;
        ActivePreset = preset;
        Orthographic = true;
    }

    /// <summary>Turns the view about the target. After a bake frame the distance first pulls
    /// back to at least <see cref="_framedOrbitDistance"/>, and any drag leaves the preset.</summary>
    public void Orbit(Vector2 delta)
    {
        // Pulls back to at least the framed orbit distance on the first real drag after FrameBake.
        // Otherwise the close orthographic framing distance would put the eye inside the subject
        // in perspective.
        if (delta != Vector2.Zero && _framedHalfHeight != null)
        {
            _distance = Math.Max(_distance, _framedOrbitDistance);
        }
        if (delta != Vector2.Zero)
        {
            ActivePreset = null;
        }
        if (_up != Vector3.UnitY)
        {
            // Top and bottom views use another up; go back upright before orbiting. Pitch is
            // clamped so the view direction never lines up with up.
            _up = Vector3.UnitY;
            // Uses 1.5 rad, just under π/2, so forward never becomes parallel to UnitY.
            _pitch = Math.Clamp(_pitch, -1.5f, 1.5f);
        }
        // Turns 0.008 rad per pixel. IEEERemainder keeps yaw within ±π, so it does not grow
        // without bound.
        _yaw = MathF.IEEERemainder(_yaw + delta.X * 0.008f, MathF.PI * 2f);
        _pitch = Math.Clamp(_pitch + delta.Y * 0.008f, -1.5f, 1.5f);
    }

    public void Pan(Vector2 delta)
    {
        // Uses the same basis as CameraWorld.
        Vector3 forward = Vector3.Normalize(Target - Position);
        Vector3 right = Vector3.Normalize(Vector3.Cross(forward, _up));
        Vector3 up = Vector3.Cross(right, forward);
        // Gives world units per pixel at the target depth. For example, at distance 5.22 in
        // perspective with a 614 px viewport: 2 × 5.22 × tan 30° / 614 ≈ 0.0049.
        float unitsPerPixel = 2f * (Orthographic
            ? OrthographicHalfHeight
            : _distance * MathF.Tan(FovDegrees * MathF.PI / 360f)) / Size.Y;
        Target += (-right * delta.X + up * delta.Y) * unitsPerPixel;
    }

    public void Zoom(float wheel)
    {
        if (_framedHalfHeight is float half)
        {
            // Orthographic keeps the camera on its preset's line and sizes the frame instead.
            _framedHalfHeight = Math.Clamp(half * MathF.Exp(-wheel * 0.15f), 1e-5f, 500f);
            return;
        }
        // Clamps the distance to 0.05-500.
        _distance = Math.Clamp(_distance * MathF.Exp(-wheel * 0.15f), 0.05f, 500f);
    }

    /// <summary>Moves the orbit's own centre.</summary>
    public void Focus(Vector3 target) => Target = target;

    /// <summary>Views a bake from its preset and position, fitting the orthographic extent to
    /// the bake's height and aspect.</summary>
    public void FrameBake(BakeFrame frame)
    {
        SetPreset(frame.Preset);
        Target = frame.Center;
        _distance = Vector3.Distance(frame.Position, frame.Center);
        // Uses 0.575, which is half the diagonal times 1.15, the same margin TryFrame applies to
        // the radius.
        _framedOrbitDistance = (frame.Maximum - frame.Minimum).Length() * 0.575f;
        // Takes the larger of the two half heights, so a bake wider than the viewport still fits
        // horizontally. For example, half height 1 with bake aspect 2 on a 1.5 viewport gives
        // 1.33.
        _framedHalfHeight = Math.Max(frame.HalfHeight, frame.HalfHeight * frame.Aspect / (Size.X / Size.Y));
    }

    /// <summary>
    /// Centres the orbit on bounds at a distance that fits them, keeping the current direction. On
    /// false it leaves every camera field unchanged and explains why in diagnostic. On success
    /// diagnostic is null.
    /// </summary>
    public bool TryFrame(EditorBounds bounds, out string diagnostic)
    {
        static bool Finite(Vector3 v) => float.IsFinite(v.X) && float.IsFinite(v.Y) && float.IsFinite(v.Z);
        // Gives a non-empty diagnostic from the session precedence, and nothing is framed. This
        // requires Diagnostic to be non-null.
        diagnostic = bounds.Diagnostic.Length > 0 ? bounds.Diagnostic : null;
        if (diagnostic != null)
        {
            return false;
        }
        if (!Finite(bounds.Minimum) || !Finite(bounds.Maximum) ||
            bounds.Minimum.X > bounds.Maximum.X || bounds.Minimum.Y > bounds.Maximum.Y ||
            bounds.Minimum.Z > bounds.Maximum.Z)
        {
            diagnostic = "Finite model bounds are required to frame this view.";
            return false;
        }
        // Halves before adding, so Minimum + Maximum cannot overflow to infinity for finite bounds
        // near float.MaxValue.
        Vector3 center = bounds.Minimum * 0.5f + bounds.Maximum * 0.5f;
        Vector3 extent = bounds.Maximum * 0.5f - bounds.Minimum * 0.5f;
        // Computes in double for the same reason.
        double radius = Math.Sqrt(
            (double)extent.X * extent.X + (double)extent.Y * extent.Y + (double)extent.Z * extent.Z);
        double vertical = FovDegrees * Math.PI / 360.0;
        // Wide viewports are limited by the vertical field; tall ones horizontally.
        double horizontal = Math.Min(vertical, Math.Atan(Math.Tan(vertical) * Size.X / Size.Y));
        // Uses sine in perspective, so the bounding sphere touches the view cone. For example,
        // radius 1 gives 1.15 / 0.5 = 2.3. Orthographic uses tangent, with a 0.05 floor matching
        // Zoom's minimum.
        double framedDistance = Orthographic
            ? Math.Max(0.05, radius * 1.15 / Math.Tan(horizontal))
            : Math.Max(0.05, radius * 1.15 / Math.Sin(horizontal));
        // Uses 300, which is below the 1000 far plane and the 500 zoom limit.
        if (!double.IsFinite(framedDistance) || framedDistance + radius > 300.0)
        {
            diagnostic = "Model bounds are too large to frame in the current viewport range.";
            return false;
        }
        // The look-at point has to be representable next to the camera distance. Otherwise framing
        // a huge model silently collapses the view onto its centre instead of expressing "too far".
        float magnitude = Math.Max(
            Math.Abs(center.X), Math.Max(Math.Abs(center.Y), Math.Abs(center.Z)));
        // Uses 1.1920929E-7, the float epsilon, so magnitude times it is one ULP near the centre.
        // The centre must resolve to 1% of the radius, with a 1e-5 floor.
        if (magnitude * 1.1920929E-7 > Math.Max(1e-5, radius * 0.01))
        {
            diagnostic = "Model coordinates exceed this camera's precision. Move the model nearer the origin.";
            return false;
        }
        // Keep the current orbit direction, and refuse rather than retargeting if the eye
        // cannot be placed at the framed distance in single precision.
        Vector3 forward = new Vector3(
            MathF.Sin(_yaw) * MathF.Cos(_pitch), MathF.Sin(_pitch), -MathF.Cos(_yaw) * MathF.Cos(_pitch));
        Vector3 eye = center + forward * (float)framedDistance;
        // Catches the eye collapsing onto the centre when the added offset is lost to rounding.
        if (!Finite(eye) || Vector3.Distance(eye, center) < framedDistance * 0.5)
        {
            diagnostic = "Model coordinates exceed this camera's precision. Move the model nearer the origin.";
            return false;
        }
        Target = center;
        _distance = (float)framedDistance;
        // Drops any framed extent, so an orthographic view after framing follows the new distance.
        _framedHalfHeight = null;
        return true;
    }
}
