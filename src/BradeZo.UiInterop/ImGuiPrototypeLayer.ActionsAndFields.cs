/*
 * Holds the fixed label tables that the editor's combos, menus and ring pages draw from, plus thin
 * action methods that each forward a menu choice to one session command string or file picker. The
 * field helpers wrap ImGui drag, slider and combo widgets and clamp whatever was entered back into
 * range before returning it. The roundness panel and material slider copy the current value into a
 * local, let ImGui edit it, and pass the widget's changed flag and a session setter to Track.
 * Segment projects two world points and draws an outlined screen line.
 */
namespace BradeZo.UiInterop;

using System;
using System.Numerics;
using Hexa.NET.ImGui;

/// <summary>
/// The editor's Dear ImGui surface. It owns no document state: every field shown reads the live
/// <see cref="IEditorSession"/>, and every control feeds one of its commands.
/// </summary>
public sealed partial class ImGuiPrototypeLayer : IDisposable
{
    static readonly string[] MappingNames = { "Triplanar", "Box", "Planar", "Spherical", "Cylindrical" };
    static readonly string[] TextureSlotNames =
    {
        "Colour", "Normal", "Roughness", "Metallic", "Occlusion", "Glow", "Height",
    };
    static readonly string[] BakeAxes =
    {
        "From +X (right)", "From -X (left)", "From +Y (top)", "From -Y (bottom)", "From +Z (back)", "From -Z (front)",
    };
    /// <summary>
    /// Pairs each BakeMaps value with its label so one array supplies both the text and the flag a
    /// choice stands for.
    /// </summary>
    static readonly (BakeMaps Maps, string Label)[] BakeChoices =
    {
        (BakeMaps.BaseColor, "Base color"), (BakeMaps.Normal, "Tangent-space normal"),
        (BakeMaps.Orm, "Packed ORM (AO / roughness / metallic)"), (BakeMaps.Height, "Height (16-bit)"),
        (BakeMaps.Emission, "Emission"), (BakeMaps.Sprite, "Lit sprite (studio)"),
        (BakeMaps.Occlusion, "Separate AO"), (BakeMaps.Roughness, "Separate roughness"),
        (BakeMaps.Metallic, "Separate metallic"),
    };
    static readonly string[] Exact3D =
    {
        "RoundBox", "BoxFrame", "CappedTorus", "Link", "HexPrism", "Octahedron", "Pyramid",
        "RoundedCylinder", "CappedCone", "RoundCone", "CutSphere", "CutHollowSphere",
        "SolidAngle", "HollowCylinder", "DeathStar", "Rhombus",
    };
    static readonly string[] Bounded3D = { "EllipsoidBound", "TriPrismBound" };
    /// <summary>
    /// Both profile lists hold the same 23 profiles in the same order and differ only by prefix, so
    /// a position in one matches the same profile in the other.
    /// </summary>
    static readonly string[] ExtrudedProfiles =
    {
        "ExtrudedCircle", "ExtrudedBox", "ExtrudedRoundBox", "ExtrudedTriangle", "ExtrudedHexagon",
        "ExtrudedTrapezoid", "ExtrudedChamferBox", "ExtrudedIsoscelesTriangle", "ExtrudedPentagon", "ExtrudedOctagon",
        "ExtrudedPie", "ExtrudedCutDisk", "ExtrudedArc", "ExtrudedRoundedX", "ExtrudedHeart", "ExtrudedRhombus",
        "ExtrudedHexagram", "ExtrudedVesica", "ExtrudedMoon", "ExtrudedParallelogram", "ExtrudedUnevenCapsule",
        "ExtrudedPentagram", "ExtrudedTunnel",
    };
    static readonly string[] RevolvedProfiles =
    {
        "RevolvedCircle", "RevolvedBox", "RevolvedRoundBox", "RevolvedTriangle", "RevolvedHexagon", "RevolvedTrapezoid",
        "RevolvedChamferBox", "RevolvedIsoscelesTriangle", "RevolvedPentagon", "RevolvedOctagon", "RevolvedPie",
        "RevolvedCutDisk", "RevolvedArc", "RevolvedRoundedX", "RevolvedHeart", "RevolvedRhombus", "RevolvedHexagram",
        "RevolvedVesica", "RevolvedMoon", "RevolvedParallelogram", "RevolvedUnevenCapsule", "RevolvedPentagram", "RevolvedTunnel",
    };
    /// <summary>The session's skeleton templates; each one is added by its "skeleton_" command.</summary>
    static readonly string[] SkeletonTemplates = { "Human", "Quadruped", "Bird", "Fish", "Snake", "Spider", "Insect", "Tentacle" };
    /// <summary>What can be added inside a chosen object, by the kind the session's CreateChild takes.</summary>
    static readonly (string Label, string Kind)[] ChildKinds =
    {
        ("Sphere", "sphere"), ("Box", "box"), ("Cylinder", "cylinder"), ("Torus", "torus"), ("Capsule", "capsule"), ("Cone", "cone"),
        ("Empty group", "group"), ("Bone", "bone"), ("Camera", "camera"), ("Point light", "light_point"),
        ("Spot light", "light_spot"), ("Sun light", "light_sun"),
    };
    static readonly string[] DollyEases = { "Steady speed between points", "Smooth speed", "Jump from point to point" };
    /// <summary>
    /// All entries but the first and last carry real pixel sizes. Those two hold 0 and -1 instead,
    /// so code reading Width and Height must tell them apart from a resolution.
    /// </summary>
    static readonly (string Label, int Width, int Height)[] RenderSizes =
    {
            ("Viewport", 0, 0), ("1280 x 720", 1280, 720), ("1920 x 1080", 1920, 1080),
            ("2560 x 1440", 2560, 1440), ("3840 x 2160", 3840, 2160), ("1080 x 1080", 1080, 1080),
            ("1080 x 1920", 1080, 1920), ("Custom", -1, -1),
        };
    static readonly string[] LightKinds = { "Point", "Spot", "Sun" };
    static readonly string[] TextAlignments = { "Left", "Centre", "Right" };

    /// <summary>
    /// Packed 32-bit ImGui colours. All six share one top byte, so every strip is drawn at the same
    /// opacity.
    /// </summary>
    static readonly uint[] StripColours =
    {
        0xCC6F9A3Du, 0xCC3D7C9Au, 0xCC9A5A3Du, 0xCC7D3D9Au, 0xCC3D9A8Au, 0xCC9A8A3Du,
    };

    static readonly string[] ConstraintNames = { "Look at", "Copy rotation", "Copy location" };

    /// <summary>
    /// The chosen output path goes straight to StartBake; whatever the picker hands back is baked.
    /// </summary>
    void BakeOne()
        => _session.PickBakeOutput(path => StartBake(path));

    /// <summary>
    /// ChooseCharacterModel is passed as the picker's callback and receives the chosen file.
    /// </summary>
    void ImportModel()
        => _session.PickModelFile(ChooseCharacterModel);

    /// <summary>
    /// ChangeCharacter receives a function from the old character to a new one with the animation
    /// at the picked path added.
    /// </summary>
    void ImportAnimation()
        => _session.PickAnimationFile(path
            => ChangeCharacter(old => _session.AddCharacterAnimation(old, path)));

    /// <summary>
    /// Each of these actions sends one fixed command string to the session. The string decides what
    /// runs, not the method name: Empty sends "empty_group" while Group sends "group", and
    /// HumanBody sends "skeleton_body".
    /// </summary>
    void NewScene()
        => _session.Command("new");

    void OpenScene()
        => _session.Command("open");

    void RecoverScene()
        => _session.Command("recover");

    void SaveScene()
        => _session.Command("save");

    void SaveSceneAs()
        => _session.Command("save_as");

    void ImportSceneModel()
        => _session.Command("import_model");

    void ImportSceneAnimation()
        => _session.Command("import_animation");

    void Exit()
        => _session.Command("exit");

    void Empty()
        => _session.Command("empty_group");

    void BlankBone()
        => _session.Command("bone");

    void HumanBody()
        => _session.Command("skeleton_body");

    void AddCamera()
        => _session.Command("camera");

    void AddPointLight()
        => _session.Command("light_point");

    void AddSpotLight()
        => _session.Command("light_spot");

    void AddSunLight()
        => _session.Command("light_sun");

    void Group()
        => _session.Command("group");

    /// <summary>
    /// Frame and Fit differ only in the flag passed to FrameView: false for Frame, true for Fit.
    /// </summary>
    void Frame()
        => FrameView(false);

    void Fit()
        => FrameView(true);

    void Undo()
        => _session.Command("undo");

    void Redo()
        => _session.Command("redo");

    void Copy()
        => _session.Command("copy");

    void Paste()
        => _session.Command("paste");

    void Duplicate()
        => _session.Command("duplicate");

    void Delete()
        => _session.Command("delete");

    void RoundnessPanel(ref EditorFrame frame)
    {
        // The radio states come from frame.SurfaceMode, where 0 is round and 1 is onion shell. A
        // click goes through Discrete rather than Track, because it is a single choice, not a
        // drag.
        if (ImGui.RadioButton("Round", frame.SurfaceMode == 0))
        {
            Discrete(() => _session.SetSurfaceMode(0));
        }
        ImGui.SameLine();
        if (ImGui.RadioButton("Onion shell", frame.SurfaceMode == 1))
        {
            Discrete(() => _session.SetSurfaceMode(1));
        }
        // The same offset value is labelled as half thickness in shell mode and as expansion in
        // round mode.
        ImGui.TextUnformatted(frame.SurfaceMode == 1
            ? "Shell half thickness / local units" : "Expand surface / local units");
        ImGui.SetNextItemWidth(-1);
        // ImGui edits by ref, so the value is copied into a local; only the session setter records
        // the change, never the frame.
        var offset = frame.SurfaceOffset;
        Track(ImGui.DragFloat("##surfaceOffset", ref offset, 0.01f, 0, 1000000, "%.3f"), () => _session.SetSurfaceOffset(offset));
        // Layer count and spacing appear only in shell mode. The early return also skips the
        // round-mode help text below.
        if (frame.SurfaceMode == 1)
        {
            ImGui.TextUnformatted("Layers (inward from original surface)");
            ImGui.SetNextItemWidth(-1);
            var layers = frame.OnionLayerCount;
            Track(ImGui.SliderInt("##onionLayers", ref layers, 1, 32), () => _session.SetOnionLayerCount(layers));
            ImGui.TextUnformatted("Layer spacing / local units");
            ImGui.SetNextItemWidth(-1);
            var spacing = frame.OnionLayerSpacing;
            // The lower bound of 0.0001 keeps the spacing strictly positive when dragged.
            Track(ImGui.DragFloat("##onionSpacing", ref spacing, 0.01f, 0.0001f, 1000000, "%.3f"),
                () => _session.SetOnionLayerSpacing(spacing));
            ImGui.TextWrapped("Each layer extends by the half thickness on both sides of its center. "
                + "Keep spacing above twice that amount for a gap. Layers need enough interior depth to "
                + "appear, and closed outer shells hide them in the shaded view.");
            return;
        }
        // The help text depends on whether the selection is a group, since a group's offset acts
        // on the combined shape.
        ImGui.TextWrapped(
            frame.IsGroup
                ? "Expands the surface of everything in the group as one shape and rounds its hard "
                + "edges, including those its booleans make. Zero preserves it."
                : "Expands the primitive surface and rounds hard edges. Zero preserves the base shape.");
    }

    /// <summary>
    /// Round and Shell make the same session calls as the two radio buttons in RoundnessPanel.
    /// </summary>
    void Round()
        => Discrete(() => _session.SetSurfaceMode(0));

    void Shell()
        => Discrete(() => _session.SetSurfaceMode(1));

    void Slider(string label, string id, float value, float most, Func<float, EditorMaterial> change)
    {
        ImGui.TextUnformatted(label);
        ImGui.SetNextItemWidth(-1);
        // The value is clamped before building the material, because ImGui lets a Ctrl+click typed
        // entry leave the slider's range. For example, 3.7 typed with most 1 is stored as 1.
        Track(ImGui.SliderFloat(id, ref value, 0, most, "%.2f"), () => _session.SetMaterial(change(Math.Clamp(value, 0, most))));
    }

    /// <summary>World overlay → screen. Diagram y grows upward; screen y downward.</summary>
    static Vector2 ToDeviceScreen(Vector2 v, ref MapView view)
        => view.Center + new Vector2(v.X, -v.Y) * view.Scale;

    /// <summary>A narrow drag field clamped to its range; a non-finite entry returns to the lower bound.</summary>
    internal static float AngleRow(string label, float value, float speed, float least, float most, string format)
    {
        ImGui.SetNextItemWidth(130);
        ImGui.DragFloat(label, ref value, speed, least, most, format);
        // This check must come before the clamp, because Math.Clamp passes NaN through unchanged.
        // A NaN entry therefore returns least, while a finite 400 with most 360 returns 360.
        if (!float.IsFinite(value))
        {
            return least;
        }

        return Math.Clamp(value, least, most);
    }

    void Segment(Vector3 from, Vector3 to, ImDrawListPtr draw, uint colour, float width = 1.5f)
    {
        // If either endpoint fails to project, nothing is drawn, rather than a line to a
        // meaningless screen point.
        if (!ProjectWorld(from, out var a) || !ProjectWorld(to, out var b))
        {
            return;
        }

        draw.AddLine(a, b, 0xFF000000u, width + 2f);
        draw.AddLine(a, b, colour, width);
    }

    /// <summary>A drag field clamped to its range; a non-finite entry returns to the lower bound.</summary>
    internal static float RangeField(string label, float value, float speed, float least, float most, string format)
    {
        ImGui.SetNextItemWidth(120);
        ImGui.DragFloat(label, ref value, speed, least, most, format);
        // As in AngleRow, the NaN test precedes the clamp, since a clamp alone would return NaN.
        // Only the width of 120 differs.
        if (!float.IsFinite(value))
        {
            return least;
        }

        return Math.Clamp(value, least, most);
    }

    /// <summary>An integer slider clipped to <paramref name="least"/>..<paramref name="most"/>.</summary>
    internal static int IntRangeField(string label, int value, int least, int most)
    {
        ImGui.SetNextItemWidth(120);
        ImGui.SliderInt(label, ref value, least, most);
        // Sliders accept typed values outside their bounds, so the result is clipped. For example,
        // 50 with a range of 1 to 32 returns 32.
        return Math.Clamp(value, least, most);
    }

    /// <summary>A combo over the offered positions, returned clamped so a stale selection cannot escape.</summary>
    internal static int ComboBox(string label, int value, string items, int count)
    {
        // ImGui's single-string Combo overload takes the items as one zero-separated string.
        ImGui.SetNextItemWidth(120);
        ImGui.Combo(label, ref value, items);
        // Count must be at least 1, because Math.Clamp throws when its minimum exceeds its
        // maximum. With a count of 5, a stored 7 comes back as 4.
        return Math.Clamp(value, 0, count - 1);
    }

    /// <summary>One ring entry: a label and what it runs; submenu entries carry a page.</summary>
    sealed record RadialItem(
        string Label,
        Action? Run = null,
        bool Enabled = true,
        bool Checked = false,
        int Page = -1,
        bool Stay = false);

    /// <summary>A value adjustable from a ring page, with its step, range and how it is applied.</summary>
    sealed record RadialSetting(string Label, float Value, float Step, float Least, float Most, Action<float> Apply, bool Whole = false);
}
