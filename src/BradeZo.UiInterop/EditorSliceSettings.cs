/*
 * Immutable settings record whose init-only properties are fixed once construction ends, so
 * callers set only the values they need through an object initializer, or through a
 * with-expression that copies an existing instance. Any property not set keeps its initializer
 * value, or zero or false where none is written.
 */
using System.Text.Json.Serialization;

namespace BradeZo.UiInterop;

public sealed record EditorSliceSettings
{
    public float Scale { get; init; } = 10f;
    public float LayerHeight { get; init; } = 0.2f;
    public float LineWidth { get; init; } = 0.45f;
    public int Perimeters { get; init; } = 2;
    public float InfillDensity { get; init; } = 0.2f;
    public int TopLayers { get; init; } = 4;
    public int BottomLayers { get; init; } = 4;
    public float FirstLayerHeight { get; init; } = 0.2f;
    /// <summary>
    /// Defaults to zero because there is no initializer, and this record does not restrict which
    /// integer values it accepts.
    /// </summary>
    public int InfillPattern { get; init; }
    public float InfillAngle { get; init; } = 45f;
    public bool OuterWallFirst { get; init; }
    public int Seam { get; init; }
    public int SkirtLoops { get; init; } = 1;
    public float SkirtDistance { get; init; } = 5f;
    public float BrimWidth { get; init; }
    public float FilamentDiameter { get; init; } = 1.75f;
    public float Flow { get; init; } = 1f;
    public float FanSpeed { get; init; } = 1f;
    public int NozzleTemperature { get; init; } = 210;
    public int BedTemperature { get; init; } = 60;
    public float PrintSpeed { get; init; } = 50f;
    public float OuterWallSpeed { get; init; } = 30f;
    public float FirstLayerSpeed { get; init; } = 20f;
    public float TravelSpeed { get; init; } = 150f;
    public float Retraction { get; init; } = 0.8f;
    public float ZHop { get; init; }
    public float BedWidth { get; init; } = 220f;
    public float BedDepth { get; init; } = 220f;
    public float OffsetX { get; init; }
    public float OffsetY { get; init; }
    /// <summary>
    /// Adaptive layers are off by default, but MinLayerHeight and AdaptiveStep below keep their own
    /// defaults, and nothing here relates them to LayerHeight.
    /// </summary>
    public bool AdaptiveLayers { get; init; }
    public float MinLayerHeight { get; init; } = 0.08f;
    public float AdaptiveStep { get; init; } = 0.15f;
    public bool Supports { get; init; }
    public float SupportAngle { get; init; } = 50f;
    public float SupportSpacing { get; init; } = 2.5f;
    public float BridgeSpeed { get; init; } = 25f;
    public float BridgeFlow { get; init; } = 0.95f;
    /// <summary>
    /// Both G-code strings start non-null, so callers need no null check unless an initializer
    /// assigns null explicitly.
    /// </summary>
    public string StartGcode { get; init; } = "";
    public string EndGcode { get; init; } = "";
}
