using System;
using System.Numerics;
using System.Runtime.InteropServices;

namespace BradeZo.UiInterop;

/// <summary>Result of slicing: per-layer paths and heights, overall size, filament length,
/// estimated print time and any warnings.</summary>
public sealed record EditorSliceResult(
    EditorSlicePath[][] Layers,
    float[] Heights,
    Vector3 Size,
    float FilamentLength,
    double PrintSeconds,
    string[] Warnings)
{
    /// <summary>Filament used per material tool (index = tool 0/1/2…).</summary>
    public float[] FilamentByTool { get; init; } = Array.Empty<float>();
}

/// <summary>Surface material settings of an editor object.</summary>
public sealed record EditorMaterial(
    Vector3 Color,
    float Metallic = 0f,
    float Roughness = 0.5f,
    float Emission = 0f,
    int Mapping = 0,
    float Tiling = 1f,
    float NormalStrength = 1f)
{
    /// <summary>Texture map paths, one slot per map kind (empty = none).</summary>
    public string[] Maps { get; init; } = new string[] { "", "", "", "", "", "", "" };
    /// <summary>
    /// These init-only members sit outside the positional list, so they are set through an object
    /// initializer or a `with` expression and are not part of deconstruction. Record equality still
    /// compares them.
    /// </summary>
    public float Transmission { get; init; }
    /// <summary>
    /// The default of 1.5 applies whenever a material is built without setting this member.
    /// </summary>
    public float RefractiveIndex { get; init; } = 1.5f;
    public float HeightAmount { get; init; } = 0.05f;
    public float HeightMid { get; init; } = 0.5f;
    /// <summary>
    /// A default of Vector2.One, together with a zero offset and zero rotation, is the starting UV
    /// placement for a new material.
    /// </summary>
    public Vector2 UvScale { get; init; } = Vector2.One;
    public Vector2 UvOffset { get; init; }
    public float UvRotation { get; init; }
}

/// <summary>Per-object rig authoring settings: the IK pole, XYZ euler limits in degrees and
/// the constraint stack. Targets are bone GUIDs.</summary>
public sealed record EditorRig
{
    /// <summary>Bone (GUID) IK steers TOWARDS the pole (knee/elbow direction).</summary>
    public Guid IkPole { get; init; } = Guid.Empty;
    /// <summary>Rotate the chain's final bone to the target's world rotation (aim the foot).</summary>
    public bool IkOrient { get; init; }
    /// <summary>Clamp the whole pose's per-bone XYZ to [Min,Max] (degrees).</summary>
    public bool Limited { get; init; }
    /// <summary>Limit Min X/Y/Z (deg).</summary>
    public System.Numerics.Vector3 LimitMin { get; init; } = new(-180f);
    /// <summary>Limit Max X/Y/Z (deg).</summary>
    public System.Numerics.Vector3 LimitMax { get; init; } = new(180f);
    /// <summary>The constraint stack, in order.</summary>
    public EditorConstraint[] Constraints { get; init; } = Array.Empty<EditorConstraint>();
}

/// <summary>A single rig constraint: its kind, target GUID and influence.</summary>
public sealed record EditorConstraint(int Kind, Guid Target, float Influence = 1f);
