/*
 * Holds the editor's panel sizes, panel visibility and viewport options as a JSON-serializable
 * snapshot. Capture copies every value from a viewport, and Apply writes them back after Validate
 * has checked them. Validate throws InvalidDataException when the version, a range or a mode index
 * is unusable, so a bad layout is refused as a whole. The five required properties must be present
 * in JSON or deserialization fails, while the others fall back to their initializers.
 */
using System;
using System.IO;
using System.Text.Encodings.Web;
using System.Text.Json;
using System.Text.Json.Serialization;

namespace BradeZo.UiInterop;

public sealed record EditorWorkspaceLayout
{
    /// <summary>
    /// Validate accepts only 1; Capture does not set it, so captured layouts carry this initializer
    /// value.
    /// </summary>
    [JsonRequired] public int Version { get; init; } = 1;
    [JsonRequired] public float SceneWidth { get; init; } = 220f;
    [JsonRequired] public float InspectorWidth { get; init; } = 320f;
    [JsonRequired] public bool ShowScene { get; init; } = true;
    [JsonRequired] public bool ShowInspector { get; init; } = true;
    public int Lighting { get; init; } = EditorViewport.DefaultLighting;
    public bool ShowGrid { get; init; } = true;
    public bool ShowBounds { get; init; }
    public float UnitScale { get; init; } = EditorViewport.DefaultUnitScale;
    public bool Snap { get; init; }
    /// <summary>
    /// Zero is a legal move step (range 0 to 100000), unlike SnapAngle and SnapScale, whose
    /// minimums are positive.
    /// </summary>
    public float SnapMove { get; init; }
    public float SnapAngle { get; init; } = 15f;
    public float SnapScale { get; init; } = 0.1f;
    public int Preview { get; init; } = EditorViewport.DefaultPreview;
    public int EditQuality { get; init; } = EditorViewport.DefaultEditQuality;
    public bool ShowAssets { get; init; } = true;
    public float AssetsHeight { get; init; } = EditorViewport.DefaultAssetsHeight;
    /// <summary>
    /// JSON can still set this to null; Apply maps null to "" and Validate counts null as length 0.
    /// </summary>
    public string AssetFolder { get; init; } = "";
    /// <summary>
    /// Zero is allowed and skips the timeline range check; any other value must lie between the
    /// viewport's timeline minimum and maximum.
    /// </summary>
    public float TimelineHeight { get; init; }

    public static EditorWorkspaceLayout Capture(EditorViewport viewport) => new()
    {
        SceneWidth = viewport.SceneWidth,
        InspectorWidth = viewport.InspectorWidth,
        ShowScene = viewport.ShowScene,
        ShowInspector = viewport.ShowInspector,
        Lighting = viewport.Lighting,
        ShowGrid = viewport.ShowGrid,
        ShowBounds = viewport.ShowBounds,
        UnitScale = viewport.UnitScale,
        Snap = viewport.Snap,
        SnapMove = viewport.SnapMove,
        SnapAngle = viewport.SnapAngle,
        SnapScale = viewport.SnapScale,
        Preview = viewport.Preview,
        EditQuality = viewport.EditQuality,
        ShowAssets = viewport.ShowAssets,
        AssetsHeight = viewport.AssetsHeight,
        AssetFolder = viewport.AssetFolder,
        TimelineHeight = viewport.TimelineHeight,
    };

    /// <summary>
    /// Validation runs before any assignment, so an invalid layout throws without leaving the
    /// viewport half updated.
    /// </summary>
    public void Apply(EditorViewport viewport)
    {
        Validate();
        viewport.SceneWidth = SceneWidth;
        viewport.InspectorWidth = InspectorWidth;
        viewport.ShowScene = ShowScene;
        viewport.ShowInspector = ShowInspector;
        viewport.Lighting = Lighting;
        viewport.ShowGrid = ShowGrid;
        viewport.ShowBounds = ShowBounds;
        viewport.UnitScale = UnitScale;
        viewport.Snap = Snap;
        viewport.SnapMove = SnapMove;
        viewport.SnapAngle = SnapAngle;
        viewport.SnapScale = SnapScale;
        viewport.Preview = Preview;
        viewport.EditQuality = EditQuality;
        viewport.ShowAssets = ShowAssets;
        viewport.AssetsHeight = AssetsHeight;
        // Guards against a null folder that came from deserialized JSON.
        viewport.AssetFolder = AssetFolder ?? "";
        viewport.TimelineHeight = TimelineHeight;
    }

    public void Validate()
    {
        // Float checks call IsFinite before the range tests because every comparison with NaN is
        // false, so a NaN would pass them. Mode values must be indexes into the viewport's mode
        // arrays. For example, SceneWidth 500 fails because it is above 480, and Lighting equal to
        // LightingModes.Length fails because it is one past the last index.
        if (Version != 1 || !float.IsFinite(SceneWidth)
            || !float.IsFinite(InspectorWidth)
            || Lighting < 0 || Lighting >= EditorViewport.LightingModes.Length
            || Preview < 0 || Preview >= EditorViewport.PreviewModes.Length
            || EditQuality < 0
            || EditQuality >= EditorViewport.EditQualities.Length
            || !float.IsFinite(UnitScale) || UnitScale < 0.001f || UnitScale > 100000
            || !float.IsFinite(SnapMove) || SnapMove < 0 || SnapMove > 100000
            || !float.IsFinite(SnapAngle) || SnapAngle < 0.01f || SnapAngle > 180
            || !float.IsFinite(SnapScale) || SnapScale < 0.001f || SnapScale > 100
            || SceneWidth < 140 || SceneWidth > 480
            || InspectorWidth < 260 || InspectorWidth > 600
            || !float.IsFinite(AssetsHeight) || AssetsHeight < EditorViewport.MinimumAssetsHeight || AssetsHeight > EditorViewport.MaximumAssetsHeight
            || !float.IsFinite(TimelineHeight) || (TimelineHeight != 0
                && (TimelineHeight < EditorViewport.MinimumTimelineHeight || TimelineHeight > EditorViewport.MaximumTimelineHeight))
            || (AssetFolder?.Length ?? 0) > 1024)
        {
            throw new InvalidDataException("The saved workspace version or panel sizes are invalid.");
        }
    }
}
