/*
 * Draws the scene's cameras and lights as wire gizmos over the editing view. It also supplies the
 * inspector panels that change the selected light's or camera's value array, the slicer settings
 * panel, and two slice previews: one layer from above, and the stack of layers from a tilted side.
 * The inspectors read fixed slots of the object's values and pass each edit as a closure to
 * Discrete or Track. The settings panel rebuilds the settings from its widgets on every call and,
 * on a change, stores them and clears _sliceResult. Both previews read _sliceSettings, _sliceLayer
 * and SliceColour, and cap their line count by SliceLineBudget.
 */
using System;
using System.Numerics;
using System.Runtime.InteropServices;
using System.Text.Json;
using Hexa.NET.ImGuizmo;
using Vortice.Direct3D11;

using ImGui = Hexa.NET.ImGui.ImGui;
using ImDrawListPtr = Hexa.NET.ImGui.ImDrawListPtr;
using ImGuiConfigFlags = Hexa.NET.ImGui.ImGuiConfigFlags;
using ImGuiCond = Hexa.NET.ImGui.ImGuiCond;
using ImGuiCol = Hexa.NET.ImGui.ImGuiCol;
using ImGuiInputTextFlags = Hexa.NET.ImGui.ImGuiInputTextFlags;
using ImGuiKey = Hexa.NET.ImGui.ImGuiKey;
using ImGuiMouseButton = Hexa.NET.ImGui.ImGuiMouseButton;
using ImGuiStyleVar = Hexa.NET.ImGui.ImGuiStyleVar;
using ImGuiTableFlags = Hexa.NET.ImGui.ImGuiTableFlags;
using ImGuiTreeNodeFlags = Hexa.NET.ImGui.ImGuiTreeNodeFlags;

namespace BradeZo.UiInterop;

public sealed partial class ImGuiPrototypeLayer : IDisposable
{
    /// <summary>
    /// Draws each scene object on the background draw list. A gizmo's world size is 0.12 of the
    /// distance from the view's position to its target, so it keeps about the same size on screen
    /// as the view zooms: at distance 10 a frustum is 1.2 units deep.
    /// </summary>
    private void DrawSceneObjects(EditorFrame frame)
    {
        if (frame.SceneObjects.Length == 0)
        {
            // Returning before the clip rect is pushed keeps the push and pop paired.
            return;
        }

        var draw = ImGui.GetBackgroundDrawList();
        // Clips every gizmo to the viewport rectangle until the pop after the loop.
        draw.PushClipRect(Viewport.Origin, Viewport.Origin + Viewport.Size, true);
        var depth = Vector3.Distance(Viewport.Position, Viewport.Target);
        var size = depth * 0.12f;
        foreach (var item in frame.SceneObjects)
        {
            // An object whose position does not project is skipped whole, label included.
            if (!ProjectWorld(item.Position, out var center))
            {
                continue;
            }

            // Selection outranks kind, so a selected camera takes the selection colour rather than
            // the camera colour.
            var colour = item.Selected ? 0xFF33AAFF : item.Kind == EditorObjectKind.Camera ? 0xFFFFCC66 : 0xFF66E0FF;
            // Up × Direction gives the sideways axis that the frustum rectangle and the spot's rim
            // circle are built on.
            var right = Vector3.Cross(item.Up, item.Direction);
            if (item.Kind == EditorObjectKind.Camera)
            {
                // Slot 0 is the field of view that CameraInspector edits; an empty array falls
                // back to 50 degrees.
                var lens = item.Values.Length > 0 ? item.Values[0] : 50f;
                // Degrees × π/360 is the half angle in radians; for 50 that is 25°, so the half
                // height is tan 25° ≈ 0.466 times size. The clamp to 1..170 keeps the tangent
                // finite.
                var halfHeight = MathF.Tan(Math.Clamp(lens, 1f, 170f) * MathF.PI / 360f) * size;
                // The frustum is always drawn at a 16:9 aspect, whatever the render size.
                var halfWidth = halfHeight * 16f / 9f;
                var far = item.Position + item.Direction * size;
                // The corners run around the rectangle in order, so corner i and corner (i + 1) %
                // 4 are always neighbours.
                var corners = new[]
                {
                    far - right * halfWidth + item.Up * halfHeight,
                    far + right * halfWidth + item.Up * halfHeight,
                    far + right * halfWidth - item.Up * halfHeight,
                    far - right * halfWidth - item.Up * halfHeight,
                };
                for (var index = 0; index < corners.Length; index++)
                {
                    Segment(item.Position, corners[index], draw, colour);
                    Segment(corners[index], corners[(index + 1) % 4], draw, colour);
                }

                // A stroke from the middle of the top edge out past it shows which way is up.
                Segment((corners[0] + corners[1]) * 0.5f, far + item.Up * halfHeight * 1.35f, draw, colour);
                // The black circle drawn first gives the smaller coloured dot an outline.
                draw.AddCircleFilled(center, 4f, 0xFF000000);
                draw.AddCircleFilled(center, 2.8f, colour);
            }
            else
            {
                draw.AddCircleFilled(center, 6.45f, 0xFF000000);
                draw.AddCircleFilled(center, 4.95f, colour);
                if (item.Kind == EditorObjectKind.Sun)
                {
                    // Eight rays 45° apart, from 7.2 to 12.15 pixels out, begin just beyond the
                    // 6.45-pixel outline.
                    for (var ray = 0; ray < 8; ray++)
                    {
                        var angle = ray * MathF.PI / 4f;
                        var direction = new Vector2(MathF.Cos(angle), MathF.Sin(angle));
                        draw.AddLine(center + direction * 7.2f, center + direction * 12.15f, colour, 1.5f);
                    }
                }
                else if (item.Kind == EditorObjectKind.Spot)
                {
                    // Slot 6 is the cone angle that LightInspector edits, defaulting to 45
                    // degrees. This is the rim radius at distance size, worked out in the same way
                    // as the camera's half height.
                    var cone = MathF.Tan(Math.Clamp(item.Values.Length > 6 ? item.Values[6] : 45f, 1f, 170f) * MathF.PI / 360f) * size;
                    var tip = item.Position + item.Direction * size;
                    Vector3 previous = default;
                    // Seventeen steps of π/8 run from 0 to 2π, so the last rim point lands on the
                    // first and closes the circle. Segments start at the second point because the
                    // first has no predecessor.
                    for (var index = 0; index <= 16; index++)
                    {
                        var angle = index * MathF.PI / 8f;
                        var rim = tip + (right * MathF.Cos(angle) + item.Up * MathF.Sin(angle)) * cone;
                        if (index > 0)
                        {
                            Segment(previous, rim, draw, colour);
                        }

                        // Spokes to the rim at the quarter points 0, 4, 8 and 12; 16 is left out
                        // because it coincides with 0.
                        if (index % 4 == 0 && index < 16)
                        {
                            Segment(item.Position, rim, draw, colour);
                        }

                        previous = rim;
                    }
                }
                else
                {
                    // Any kind other than camera, sun or spot is drawn as five parallel lines
                    // along Direction: one through the centre and four offset by 0.18 of size
                    // along right and up.
                    foreach (var offset in new[] { Vector3.Zero, right * size * 0.18f, -right * size * 0.18f, item.Up * size * 0.18f, -item.Up * size * 0.18f })
                    {
                        Segment(item.Position + offset, item.Position + offset + item.Direction * size, draw, colour);
                    }
                }
            }

            if (item.Selected)
            {
                // Only a selected object gets its name, placed to the right of its dot.
                draw.AddText(center + new Vector2(13f, -7f), colour, item.Name);
            }
        }

        draw.PopClipRect();
    }

    /// <summary>
    /// The editable kind, colour, strength and reach of the selected light.
    /// </summary>
    private void LightInspector(EditorFrame frame)
    {
        // Slots 0 to 7 are read below, so a shorter array draws nothing.
        if (frame.ObjectValues.Length < 8)
        {
            return;
        }

        // The clone lets this frame's edits build on a copy while frame.ObjectValues stays as
        // given.
        var values = (float[])frame.ObjectValues.Clone();
        // Slot 0 holds the kind as a float; it is truncated and clamped to 0..2 before indexing
        // LightKinds.
        var kind = Math.Clamp((int)values[0], 0, 2);
        ImGui.TextUnformatted("Kind");
        ImGui.SetNextItemWidth(-1f);
        if (ImGui.BeginCombo("##lightkind", LightKinds[kind]))
        {
            for (var choice = 0; choice < LightKinds.Length; choice++)
            {
                // Picking the kind already set makes no edit.
                if (ImGui.Selectable(LightKinds[choice], choice == kind) && choice != kind)
                {
                    var changed = (float[])values.Clone();
                    changed[0] = choice;
                    // Only a switch into or out of sun resets slots 4 and 5. A sun's strength and
                    // softness in degrees, 1.5 and 3, do not carry over to a lamp's strength and
                    // radius, 10 and 0.1. A switch between point and spot keeps them.
                    if ((choice == EditorObjectKind.Sun) != (kind == EditorObjectKind.Sun))
                    {
                        changed[4] = choice == EditorObjectKind.Sun ? 1.5f : 10f;
                        changed[5] = choice == EditorObjectKind.Sun ? 3f : 0.1f;
                    }

                    Discrete(() => EditObjectValues(changed));
                }
            }

            ImGui.EndCombo();
        }

        var colour = new Vector3(values[1], values[2], values[3]);
        ImGui.TextUnformatted("Colour");
        ImGui.SetNextItemWidth(-1f);
        // Track receives whether the colour widget changed this frame, together with a closure
        // that writes the three channels starting at slot 1.
        Track(ImGui.ColorEdit3("##lightcolour", ref colour), () => EditObjectValues(ObjectValuesWith(1, colour.X, colour.Y, colour.Z)));

        // Slots 4 and 5 belong to every kind, but their labels, steps and ranges depend on whether
        // the light is a sun. The widget ids stay the same.
        if (kind == EditorObjectKind.Sun)
        {
            Field("Strength", "##lightstrength", 4, 0.02f, 0f, 1000f, "%.2f", "As the render panel's sun: 1.5 is a bright day.");
            Field("Softness", "##lightsize", 5, 0.1f, 0f, 90f, "%.1f deg", "The light's width across in the sky. Wider gives softer shadows.");
        }
        else
        {
            Field("Strength", "##lightstrength", 4, 0.1f, 0f, 1000000f, "%.2f", "How brightly it lights a surface one unit away; the light falls off with the square of the distance.");
            Field("Radius", "##lightsize", 5, 0.005f, 0f, 1000f, "%.3f", "The size of the lamp. A larger one gives softer shadows.");
        }

        // Slots 6 and 7 are shown only for spots, though the array always carries them.
        if (kind == EditorObjectKind.Spot)
        {
            Field("Cone", "##lightcone", 6, 0.5f, 1f, 179f, "%.0f deg", null);
            Field("Edge softness", "##lightsoft", 7, 0.01f, 0f, 1f, "%.2f", "The share of the cone, from its edge inwards, over which the light fades out.");
        }

        ImGui.TextWrapped(kind switch
        {
            EditorObjectKind.Spot => "A spot shines along its own -Y: turn it to aim it. Lights show in rendered pictures (File > Render), not in the editing view.",
            EditorObjectKind.Sun => "A sun shines along its own -Y from far away: only its turn matters, not its place. Lights show in rendered pictures (File > Render), not in the editing view.",
            _ => "A point light shines every way from where it is. Lights show in rendered pictures (File > Render), not in the editing view. Key it on the timeline to move it.",
        });
    }

    /// <summary>
    /// The selected camera's lens, a look-through to the editing view and the
    /// render the panel takes from it.
    /// </summary>
    private void CameraInspector(EditorFrame frame)
    {
        // The same eight-value guard as the light inspector.
        if (frame.ObjectValues.Length < 8)
        {
            return;
        }

        // Slot 0 is also the angle that DrawSceneObjects uses for the camera's frustum.
        Field("Field of view", "##camerafov", 0, 0.2f, 1f, 170f, "%.1f deg", "Up and down. A small angle is a long lens; a large one a wide lens.");
        Field("Lens radius", "##cameralens", 1, 0.001f, 0f, 1000f, "%.3f", "Zero keeps everything sharp. A wider lens blurs what is nearer or further than the focus distance.");
        Field("Focus distance", "##camerafocus", 2, 0.01f, 0f, 100000f, "%.3f", null);
        if (ImGui.Button("Camera to view"))
        {
            // The view's camera matrix, its place and turn, becomes this camera's world transform.
            Discrete(() => _session.SetWorldMatrix(Viewport.CameraWorld()));
        }

        // IsItemHovered refers to the item drawn last, so each tooltip check has to come straight
        // after its own button.
        if (ImGui.IsItemHovered())
        {
            ImGui.SetTooltip("Puts this camera where the editing view is looking from.");
        }

        ImGui.SameLine();
        if (ImGui.Button("View to camera"))
        {
            // Looks up the selection among the frame's objects; with no match the view does not
            // move.
            foreach (var item in frame.SceneObjects)
            {
                if (item.Id == frame.SelectionId)
                {
                    Viewport.LookFrom(item.Position, item.Direction);
                }
            }
        }

        if (ImGui.IsItemHovered())
        {
            ImGui.SetTooltip("Turns the editing view to look from this camera. The view keeps its own field of view and stays upright.");
        }

        ImGui.SameLine();
        if (ImGui.Button("Render..."))
        {
            // Copies the render settings with this camera chosen, then sets the flag for the
            // render window to open.
            _renderSettings = _renderSettings with { Camera = frame.SelectionId };
            _renderOpen = true;
        }

        ImGui.TextWrapped("A camera looks along its own +Z with its +Y up. Choose it under File > Render to take pictures from it; keyed on the timeline, it moves through a rendered animation.");
    }

    private uint SliceColour(EditorSlicePath path, float light)
    {
        // Colours by tool only when the result has more than one filament entry and the path is
        // not kind 6. Tools cycle through six colours, so tool 7 shares tool 1's blue. Otherwise
        // the colour follows the kind, and kind 4 or any unlisted kind gets grey.
        var colour = _sliceResult is { FilamentByTool: { Length: > 1 } } && path.Kind != 6
            ? (path.Tool % 6) switch
            {
                0 => new Vector3(0.95f, 0.85f, 0.35f),
                1 => new Vector3(0.35f, 0.7f, 0.95f),
                2 => new Vector3(0.95f, 0.45f, 0.4f),
                3 => new Vector3(0.45f, 0.85f, 0.5f),
                4 => new Vector3(0.85f, 0.5f, 0.9f),
                _ => new Vector3(0.9f, 0.9f, 0.9f),
            }
            : path.Kind switch
            {
                0 => new Vector3(1f, 0.87f, 0.33f),
                1 => new Vector3(0.87f, 0.67f, 0.27f),
                2 => new Vector3(0.4f, 0.8f, 0.4f),
                3 => new Vector3(0.4f, 0.53f, 0.8f),
                5 => new Vector3(0.95f, 0.35f, 0.3f),
                6 => new Vector3(0.7f, 0.5f, 0.9f),
                _ => new Vector3(0.65f, 0.65f, 0.65f),
            };
        // light dims the colour: 1 for the layer shown in full, less for the layers beneath it.
        colour *= light;
        // Packs an opaque colour with red in the low byte and blue at bit 16. For (1, 0.87, 0.33)
        // at light 1 that gives red 255, green 221 and blue 84, so 0xFF54DDFF.
        return 0xFF000000u | ((uint)(colour.Z * 255f) << 16) | ((uint)(colour.Y * 255f) << 8) | (uint)(colour.X * 255f);
    }

    /// <summary>The model, print and printer settings the slicer works from; a change drops the last slice.</summary>
    private void SliceSettingsPanel()
    {
        // Whatever the drag returns is bounded here: a non-finite value becomes least, and
        // anything else is clamped to least..most.
        float Number(string label, float value, float speed, float least, float most, string format)
        {
            ImGui.SetNextItemWidth(120f);
            ImGui.DragFloat(label, ref value, speed, least, most, format);
            return !float.IsFinite(value) ? least : Math.Clamp(value, least, most);
        }

        int Count(string label, int value, int least, int most)
        {
            ImGui.SetNextItemWidth(120f);
            ImGui.SliderInt(label, ref value, least, most);
            return Math.Clamp(value, least, most);
        }

        // items is a zero-separated list; the result is clamped to a valid index below count.
        int Choice(string label, int value, string items, int count)
        {
            ImGui.SetNextItemWidth(120f);
            ImGui.Combo(label, ref value, items);
            return Math.Clamp(value, 0, count - 1);
        }

        // Every setting is copied into a local so the widgets can edit it by reference. A new
        // settings value is assembled from these locals after all the headers.
        var editing = _sliceSettings;
        var scale = editing.Scale;
        var offsetX = editing.OffsetX;
        var offsetY = editing.OffsetY;
        var layerHeight = editing.LayerHeight;
        var firstHeight = editing.FirstLayerHeight;
        var width = editing.LineWidth;
        var perimeters = editing.Perimeters;
        var seam = editing.Seam;
        var topLayers = editing.TopLayers;
        var bottomLayers = editing.BottomLayers;
        var infillPattern = editing.InfillPattern;
        var skirtLoops = editing.SkirtLoops;
        var outerFirst = editing.OuterWallFirst;
        var density = editing.InfillDensity;
        var angle = editing.InfillAngle;
        var skirtDistance = editing.SkirtDistance;
        var brim = editing.BrimWidth;
        var bedWidth = editing.BedWidth;
        var bedDepth = editing.BedDepth;
        var diameter = editing.FilamentDiameter;
        var flow = editing.Flow;
        var fan = editing.FanSpeed;
        var hotend = editing.NozzleTemperature;
        var bed = editing.BedTemperature;
        var fastest = editing.PrintSpeed;
        var outer = editing.OuterWallSpeed;
        var firstSpeed = editing.FirstLayerSpeed;
        var travelSpeed = editing.TravelSpeed;
        var retract = editing.Retraction;
        var lift = editing.ZHop;
        var adaptive = editing.AdaptiveLayers;
        var supports = editing.Supports;
        var leastLayer = editing.MinLayerHeight;
        var step = editing.AdaptiveStep;
        var overhang = editing.SupportAngle;
        var supportSpacing = editing.SupportSpacing;
        var bridgeSpeed = editing.BridgeSpeed;
        var bridgeFlow = editing.BridgeFlow;
        var startCode = editing.StartGcode;
        var endCode = editing.EndGcode;

        if (ImGui.CollapsingHeader("Model", ImGuiTreeNodeFlags.DefaultOpen))
        {
            scale = Number("Scale, mm per unit", scale, 0.1f, 0.001f, 100000f, "%.3f");
            offsetX = Number("Place X from centre", offsetX, 0.5f, -5000f, 5000f, "%.1f mm");
            offsetY = Number("Place Y from centre", offsetY, 0.5f, -5000f, 5000f, "%.1f mm");
        }

        if (ImGui.CollapsingHeader("Layers and walls", ImGuiTreeNodeFlags.DefaultOpen))
        {
            layerHeight = Number("Layer height", layerHeight, 0.005f, 0.02f, 2f, "%.2f mm");
            firstHeight = Number("First layer height", firstHeight, 0.005f, 0.02f, 2f, "%.2f mm");
            width = Number("Line width", width, 0.005f, 0.1f, 3f, "%.2f mm");
            perimeters = Count("Walls", perimeters, 0, 8);
            ImGui.Checkbox("Outer wall first", ref outerFirst);
            seam = Choice("Seam", seam, "Nearest\0Rear\0", 2);
            ImGui.Checkbox("Adaptive layer height", ref adaptive);
            // The adaptive fields are hidden while adaptive is off, but their values still pass
            // through unchanged.
            if (adaptive)
            {
                leastLayer = Number("Least layer height", leastLayer, 0.005f, 0.02f, 2f, "%.2f mm");
                step = Number("Most sideways step", step, 0.005f, 0.01f, 5f, "%.2f mm");
                ImGui.TextDisabled("Layers thin where the surface leans; the layer height is the most.");
            }
        }

        if (ImGui.CollapsingHeader("Supports and bridges"))
        {
            ImGui.Checkbox("Supports", ref supports);
            if (supports)
            {
                overhang = Number("Overhang angle", overhang, 1f, 5f, 85f, "%.0f deg");
                supportSpacing = Number("Support line spacing", supportSpacing, 0.1f, 0.5f, 20f, "%.1f mm");
            }

            bridgeSpeed = Number("Bridge speed", bridgeSpeed, 1f, 1f, 1000f, "%.0f mm/s");
            // Fractions are shown as percentages and divided back, so a bridge flow of 0.95 shows
            // as 95 %.
            bridgeFlow = Number("Bridge flow", bridgeFlow * 100f, 0.5f, 30f, 200f, "%.0f %%") / 100f;
        }

        if (ImGui.CollapsingHeader("Infill and skins", ImGuiTreeNodeFlags.DefaultOpen))
        {
            density = Number("Infill", density * 100f, 0.5f, 0f, 100f, "%.0f %%") / 100f;
            infillPattern = Choice("Pattern", infillPattern, "Lines\0Grid\0Triangles\0", 3);
            angle = Number("Angle", angle, 1f, -360f, 360f, "%.0f deg");
            topLayers = Count("Top solid layers", topLayers, 0, 20);
            bottomLayers = Count("Bottom solid layers", bottomLayers, 0, 20);
        }

        if (ImGui.CollapsingHeader("Bed adhesion"))
        {
            skirtLoops = Count("Skirt loops", skirtLoops, 0, 10);
            skirtDistance = Number("Skirt distance", skirtDistance, 0.1f, 0f, 50f, "%.1f mm");
            brim = Number("Brim width", brim, 0.1f, 0f, 50f, "%.1f mm");
            ImGui.TextDisabled("A brim replaces the skirt.");
        }

        if (ImGui.CollapsingHeader("Filament and cooling"))
        {
            diameter = Number("Filament diameter", diameter, 0.01f, 0.5f, 5f, "%.2f mm");
            flow = Number("Flow", flow * 100f, 0.5f, 50f, 200f, "%.0f %%") / 100f;
            hotend = Count("Nozzle temperature", hotend, 0, 320);
            bed = Count("Bed temperature", bed, 0, 130);
            fan = Number("Fan after first layer", fan * 100f, 1f, 0f, 100f, "%.0f %%") / 100f;
        }

        if (ImGui.CollapsingHeader("Speed and travel"))
        {
            fastest = Number("Print speed", fastest, 1f, 1f, 1000f, "%.0f mm/s");
            outer = Number("Outer wall speed", outer, 1f, 1f, 1000f, "%.0f mm/s");
            firstSpeed = Number("First layer speed", firstSpeed, 1f, 1f, 1000f, "%.0f mm/s");
            travelSpeed = Number("Travel speed", travelSpeed, 1f, 1f, 2000f, "%.0f mm/s");
            retract = Number("Retraction", retract, 0.05f, 0f, 20f, "%.1f mm");
            lift = Number("Lift on travel", lift, 0.05f, 0f, 10f, "%.2f mm");
        }

        if (ImGui.CollapsingHeader("Printer"))
        {
            bedWidth = Number("Bed width", bedWidth, 1f, 10f, 5000f, "%.0f mm");
            bedDepth = Number("Bed depth", bedDepth, 1f, 10f, 5000f, "%.0f mm");
        }

        if (ImGui.CollapsingHeader("Start and end G-code"))
        {
            ImGui.TextDisabled("Empty uses the built-in heat, home and shutdown.");
            ImGui.TextDisabled("{nozzle} and {bed} stand for the temperatures.");
            ImGui.TextUnformatted("Start");
            ImGui.InputTextMultiline("##startGcode", ref startCode, 20_001, new Vector2(300f, 90f));
            ImGui.TextUnformatted("End");
            ImGui.InputTextMultiline("##endGcode", ref endCode, 20_001, new Vector2(300f, 90f));
        }

        // Layer heights are capped at the line width, and the least layer height at the capped
        // layer height. With a width of 0.4, a layer height of 0.6 is stored as 0.4, and a least
        // height of 0.5 becomes 0.4.
        var edited = new EditorSliceSettings
        {
            Scale = scale,
            OffsetX = offsetX,
            OffsetY = offsetY,
            LayerHeight = Math.Min(layerHeight, width),
            FirstLayerHeight = Math.Min(firstHeight, width),
            LineWidth = width,
            Perimeters = perimeters,
            OuterWallFirst = outerFirst,
            Seam = seam,
            InfillDensity = density,
            InfillPattern = infillPattern,
            InfillAngle = angle,
            TopLayers = topLayers,
            BottomLayers = bottomLayers,
            SkirtLoops = skirtLoops,
            SkirtDistance = skirtDistance,
            BrimWidth = brim,
            FilamentDiameter = diameter,
            Flow = flow,
            NozzleTemperature = hotend,
            BedTemperature = bed,
            FanSpeed = fan,
            PrintSpeed = fastest,
            OuterWallSpeed = outer,
            FirstLayerSpeed = firstSpeed,
            TravelSpeed = travelSpeed,
            Retraction = retract,
            ZHop = lift,
            BedWidth = bedWidth,
            BedDepth = bedDepth,
            AdaptiveLayers = adaptive,
            MinLayerHeight = Math.Min(leastLayer, Math.Min(layerHeight, width)),
            AdaptiveStep = step,
            Supports = supports,
            SupportAngle = overhang,
            SupportSpacing = supportSpacing,
            BridgeSpeed = bridgeSpeed,
            BridgeFlow = bridgeFlow,
            StartGcode = startCode ?? "",
            EndGcode = endCode ?? "",
        };
        // When the new settings differ from the stored ones, they replace them and the last slice
        // is dropped, so no preview shows a slice made under old settings.
        if (edited != _sliceSettings)
        {
            _sliceSettings = edited;
            _sliceResult = null;
        }

        // The slicer's scale and the viewport's unit scale are kept equal, and the workspace is
        // saved when the scale changes.
        if (_sliceSettings.Scale != Viewport.UnitScale)
        {
            Viewport.UnitScale = _sliceSettings.Scale;
            SaveWorkspace(false);
        }

        if (ImGui.Button("Reset settings"))
        {
            // Resetting keeps the viewport's unit scale, so the reset alone does not set off the
            // scale sync above.
            _sliceSettings = new EditorSliceSettings { Scale = Viewport.UnitScale };
            _sliceResult = null;
        }
    }

    /// <summary>The chosen layer seen from above, laid on a grid of the bed.</summary>
    private void SliceLayerView(ImDrawListPtr draw, EditorSliceResult result, Vector2 origin, Vector2 size)
    {
        // One scale for both axes fits the whole bed. In a 400×300 pixel area a 200×200 mm bed
        // gets min(2, 1.5) = 1.5 px/mm, so it is 300 pixels square and sits 50 pixels in from the
        // left.
        var perMillimetre = Math.Min(size.X / _sliceSettings.BedWidth, size.Y / _sliceSettings.BedDepth);
        var bed = new Vector2(_sliceSettings.BedWidth, _sliceSettings.BedDepth) * perMillimetre;
        var corner = origin + (size - bed) / 2f;
        // Points are interleaved x, y pairs in bed millimetres. y is flipped because screen y
        // grows downward.
        Vector2 Place(float[] points, int index) => corner + new Vector2(points[2 * index] * perMillimetre, bed.Y - points[2 * index + 1] * perMillimetre);

        // Grid lines every 10 mm, with every 50 mm line drawn brighter.
        for (var x = 0f; x <= _sliceSettings.BedWidth; x += 10f)
        {
            draw.AddLine(corner + new Vector2(x * perMillimetre, 0f), corner + new Vector2(x * perMillimetre, bed.Y), x % 50f == 0f ? 0xFF4A443D : 0xFF332E29);
        }

        for (var y = 0f; y <= _sliceSettings.BedDepth; y += 10f)
        {
            draw.AddLine(corner + new Vector2(0f, bed.Y - y * perMillimetre), corner + new Vector2(bed.X, bed.Y - y * perMillimetre), y % 50f == 0f ? 0xFF4A443D : 0xFF332E29);
        }

        // One budget counts every segment across all paths of the layer; once it runs out, no more
        // open segments are drawn. A path's closing segment is not counted against it.
        var remaining = SliceLineBudget;
        // _sliceLayer must be a valid index into result.Layers.
        foreach (var path in result.Layers[_sliceLayer])
        {
            var colour = SliceColour(path, 1f);
            var points = path.Points.Length / 2;
            for (var index = 1; index < points && remaining > 0; index++, remaining--)
            {
                draw.AddLine(Place(path.Points, index - 1), Place(path.Points, index), colour, 1.5f);
            }

            if (path.Closed && points > 2)
            {
                draw.AddLine(Place(path.Points, points - 1), Place(path.Points, 0), colour, 1.5f);
            }
        }
    }

    /// <summary>The print up to the chosen layer from the side, drag to turn and wheel to zoom; the layers below are thinned out.</summary>
    private void SliceStackView(ImDrawListPtr draw, EditorSliceResult result, Vector2 origin, Vector2 size, bool hovered, bool active)
    {
        var io = ImGui.GetIO();
        // A horizontal drag turns the yaw without limit. The pitch stays between 0.05 and 1.5
        // radians, from nearly side-on to nearly straight down.
        if (active && ImGui.IsMouseDragging(ImGuiMouseButton.Left))
        {
            _sliceYaw -= io.MouseDelta.X * 0.01f;
            _slicePitch = Math.Clamp(_slicePitch + io.MouseDelta.Y * 0.01f, 0.05f, 1.5f);
        }

        if (hovered && io.MouseWheel != 0f)
        {
            // Each wheel notch scales the zoom by 12 %, within 0.2 to 20.
            _sliceZoom = Math.Clamp(_sliceZoom * (1f + io.MouseWheel * 0.12f), 0.2f, 20f);
        }

        var settings = _sliceSettings;
        // The view turns about the print's middle: the bed centre moved by the model offset, at
        // half the print height.
        var middle = new Vector3(settings.BedWidth / 2f + settings.OffsetX, settings.BedDepth / 2f + settings.OffsetY, result.Size.Z / 2f);
        // The largest dimension is at least 1 mm, which keeps the scale finite. At zoom 1 it fills
        // two thirds of the shorter side: 400 pixels for a 100 mm extent gives about 2.67 px/mm.
        var extent = Math.Max(Math.Max(result.Size.X, result.Size.Y), Math.Max(result.Size.Z, 1f));
        var perMillimetre = Math.Min(size.X, size.Y) / (extent * 1.5f) * _sliceZoom;
        // right and away are the ground axes turned by the yaw; away is right turned a quarter
        // turn.
        var right = new Vector2(MathF.Cos(_sliceYaw), MathF.Sin(_sliceYaw));
        var away = new Vector2(-right.Y, right.X);
        var sine = MathF.Sin(_slicePitch);
        var cosine = MathF.Cos(_slicePitch);
        var centre = origin + size / 2f;
        Vector2 Project(float x, float y, float z)
        {
            var plan = new Vector2(x - middle.X, y - middle.Y);
            // Screen x is the distance along right. Screen y mixes depth, weighted by the sine of
            // the pitch, with height, weighted by its cosine, and is negated because screen y runs
            // down.
            return centre + new Vector2(Vector2.Dot(plan, right), -(Vector2.Dot(plan, away) * sine + (z - middle.Z) * cosine)) * perMillimetre;
        }

        var corners = new[] { Project(0f, 0f, 0f), Project(settings.BedWidth, 0f, 0f), Project(settings.BedWidth, settings.BedDepth, 0f), Project(0f, settings.BedDepth, 0f) };
        for (var index = 0; index < 4; index++)
        {
            draw.AddLine(corners[index], corners[(index + 1) % 4], 0xFF5A534B);
        }

        var last = _sliceLayer;
        // Counts the points below the chosen layer in kinds 0, 4 and 6, the only kinds drawn
        // there.
        long below = 0;
        for (var layer = 0; layer < last; layer++)
        {
            foreach (var path in result.Layers[layer])
            {
                if (path.Kind is 0 or 4 or 6)
                {
                    below += path.Points.Length / 2;
                }
            }
        }

        var chosenPoints = 0;
        foreach (var path in result.Layers[last])
        {
            chosenPoints += path.Points.Length / 2;
        }

        // Up to 3500 points are set aside for the chosen layer, and at least 1000 remain for the
        // layers below. skip draws every skip-th lower layer, from 1 to 4. stride thins points
        // within the paths drawn. With a budget of 10000 and 60000 points below, skip is min(4, 6)
        // = 4 and stride is ceil(15000 / 10000) = 2.
        var budget = Math.Max(SliceLineBudget - Math.Min(chosenPoints, 3500), 1000);
        var skip = (int)Math.Max(1L, Math.Min(4L, (below + budget - 1) / budget));
        var stride = (int)Math.Max(1L, (below / skip + budget - 1) / budget);

        for (var layer = 0; layer <= last; layer++)
        {
            var current = layer == last;
            // The chosen layer is always drawn, whether or not it falls on a multiple of skip.
            if (!current && layer % skip != 0)
            {
                continue;
            }

            var z = result.Heights[layer];
            // Lower layers brighten from 0.4 at the bottom toward 0.85 just under the chosen
            // layer; the Max guards against dividing by zero when layer 0 is chosen.
            var light = current ? 1f : 0.4f + 0.45f * layer / Math.Max(last, 1);
            // The chosen layer is thinned only past 3500 points: with 7000 it takes every second
            // point.
            var thin = current ? Math.Max(1, chosenPoints / 3500) : stride;
            foreach (var path in result.Layers[layer])
            {
                if (!current && path.Kind is not (0 or 4 or 6))
                {
                    continue;
                }

                var colour = SliceColour(path, light);
                var points = path.Points.Length / 2;
                // Paths of one or two points step by one, so both of their ends are drawn.
                int take = points > 2 ? thin : 1, index = 0;
                var have = false;
                var prev = new Vector2();
                while (index < points)
                {
                    var at = Project(path.Points[2 * index], path.Points[2 * index + 1], z);
                    if (have)
                    {
                        draw.AddLine(prev, at, colour, current ? 1.5f : 1f);
                    }

                    prev = at;
                    have = true;
                    index += take;
                }

                // A closed path joins the last point actually drawn back to its first.
                if (path.Closed && points > 2)
                {
                    draw.AddLine(prev, Project(path.Points[0], path.Points[1], z), colour, current ? 1.5f : 1f);
                }
            }
        }
    }
}
