/*
 * Draws the inspector's sections for the selected object with ImGui widgets: transform, primitive
 * sizes, combining, deformation, text, sweep path and extruder. Each section reads the current
 * values from an EditorFrame, EditorText or EditorSweep, lets a widget edit a local copy, and
 * hands the clamped result to a setter on _session. Drags and text edits pass the widget's changed
 * flag and a setter closure to Track. Combo picks, checkboxes and buttons go through Discrete or
 * TryAction. The sweep's wall thickness is the only value kept in this class between frames.
 */
using System.Numerics;
using Hexa.NET.ImGui;

namespace BradeZo.UiInterop;

/// <summary>The inspector's sections for the selection's transform, shape, combining, deformation, text, sweep path and extruder.</summary>
public sealed partial class ImGuiPrototypeLayer : IDisposable
{
    /// <summary>The session's operation codes in order, as the scene node names them.</summary>
    static readonly string[] BooleanModes =
    {
        "Union", "Subtract", "Intersect", "Xor", "Panel cutter", "Paint", "Relief", "Engrave", "Mask", "Displace", "Indent",
    };
    /// <summary>
    /// A blend shape's index in this list is the number handed to the shape setter.
    /// </summary>
    static readonly string[] BlendShapes = { "Smooth", "Round", "Chamfer", "Stairs", "Columns", "Bead" };
    static readonly string[] MaterialBlends = { "Hard", "Smooth", "Noise" };
    /// <summary>
    /// The labels count from 1 ("Extruder 1" to "Extruder 8"), but the combo's index starts at 0,
    /// and that index is what SetExtruder receives.
    /// </summary>
    static readonly string[] Extruders = Enumerable.Range(1, 8).Select(number => $"Extruder {number}").ToArray();
    /// <summary>
    /// The chosen index is stored as a float in slot 19 of the deformation values, the one slot the
    /// rows above do not cover.
    /// </summary>
    static readonly string[] RingAxes = { "Ring about X", "Ring about Y", "Ring about Z" };
    /// <summary>The deformation's twenty values as rows: where each starts, how many it spans and its range.</summary>
    static readonly (string Label, int First, int Count, float Speed, float Least, float Most, bool Whole)[] DeformationRows =
    {
        ("Twist X / Y / Z, degrees per unit", 0, 3, 1f, -720f, 720f, false),
        ("Bend X / Y / Z, degrees per unit", 3, 3, 1f, -720f, 720f, false),
        ("Taper X / Y / Z, per unit", 6, 3, 0.01f, -100f, 100f, false),
        ("Noise amount", 9, 1, 0.01f, 0f, 1000000f, false),
        ("Noise frequency", 10, 1, 0.05f, 0.001f, 1000000f, false),
        ("Copies along X / Y / Z", 11, 3, 0.05f, 1f, 64f, true),
        ("Copy spacing X / Y / Z", 14, 3, 0.01f, 0.001f, 1000000f, false),
        ("Copies round a ring", 17, 1, 0.05f, 1f, 64f, true),
        ("Ring radius", 18, 1, 0.01f, 0f, 1000000f, false),
    };

    /// <summary>
    /// The wall thickness lives only here, not in the session, so it keeps its value across frames.
    /// It is sent only when the tube button is pressed.
    /// </summary>
    float _sweepWall = .1f;

    /// <summary>The selection's place, turn, size, pivot and shear, and whether moving it leaves its children.</summary>
    void TransformSection(EditorFrame frame)
    {
        // The value arrives by value, so the drag edits this copy. The setter sees the copy only
        // through the closure handed to Track.
        void Row(string label, string id, Vector3 value, float speed, Action<Vector3> set)
        {
            ImGui.TextUnformatted(label);
            ImGui.SetNextItemWidth(-1f);
            // Equal limits of 0 and 0 leave an ImGui drag unbounded, so these vectors take any
            // value.
            Track(ImGui.DragFloat3(id, ref value, speed, 0f, 0f, "%.3f"), () => set(value));
        }
        Row("Position", "##position", frame.Position, 0.01f, _session.SetPosition);
        Row("Rotation / degrees", "##rotation", frame.Rotation, 0.5f, _session.SetRotation);
        Row("Scale", "##scale", frame.Scale, 0.01f, _session.SetScale);
        Row("Pivot", "##pivot", frame.Pivot, 0.01f, _session.SetPivot);
        Row("Shear", "##shear", frame.Shear, 0.01f, _session.SetShear);
        // The checkbox edits a local copy. The session's property is set only when the box reports
        // a click.
        var parentOnly = _session.ParentOnly;
        if (ImGui.Checkbox("Parent only", ref parentOnly)) TryAction(() => _session.ParentOnly = parentOnly);
        if (ImGui.IsItemHovered()) ImGui.SetTooltip("Moving, turning or scaling this object leaves its children where they are.");
    }

    /// <summary>The selected primitive's own sizes, a sphere's radius, and a reset to the default sizes.</summary>
    void ShapeSection(EditorFrame frame)
    {
        // A sphere shows a single radius; every other primitive shows its list of parameters
        // instead.
        if (frame.IsSphere)
        {
            var radius = frame.Radius;
            ImGui.TextUnformatted("Radius");
            ImGui.SetNextItemWidth(-1f);
            // ImGui lets a typed value go past the drag's limits, so the value is clamped again
            // before it is sent.
            Track(ImGui.DragFloat("##radius", ref radius, 0.01f, 0.0001f, 1000000f, "%.3f"), () => _session.SetRadius(Math.Clamp(radius, 0.0001f, 1000000f)));
        }
        else foreach (var parameter in frame.Parameters)
        {
            var value = parameter.Value;
            ImGui.TextUnformatted(parameter.Label);
            ImGui.SetNextItemWidth(-1f);
            // The parameter's index makes each hidden ID unique, so drags with the same label do
            // not share state.
            Track(ImGui.DragFloat("##parameter" + parameter.Index, ref value, parameter.Speed, parameter.Minimum, parameter.Maximum, "%.3f"),
                () => _session.SetPrimitiveParameter(parameter.Index, Math.Clamp(value, parameter.Minimum, parameter.Maximum)));
        }
        // Disabled is not skipped: the button is still drawn, and EndDisabled must follow on every
        // path.
        ImGui.BeginDisabled(!frame.CanResetPrimitive);
        if (ImGui.Button("Reset sizes")) Discrete(_session.ResetPrimitiveParameters);
        ImGui.EndDisabled();
    }

    /// <summary>How the selection combines with what comes before it in its parent, and a CSG's own operands.</summary>
    void CombineSection(EditorFrame frame)
    {
        ImGui.TextWrapped(frame.CompositionHint);
        if (frame.CanEditParentOperation)
            BlendRows("parent", frame.ParentOperation, frame.ParentBlendRadius, frame.ParentBlendShape, frame.ParentBlendSteps,
                frame.ParentEdgeSoftness, frame.ParentMaterialBlend, frame.ParentMaterialWidth, _session.SetParentOperation,
                _session.SetParentBlendRadius, _session.SetParentBlendShape, _session.SetParentBlendSteps, _session.SetParentEdgeSoftness,
                _session.SetParentMaterialBlend);
        if (frame.IsCsg)
        {
            ImGui.SeparatorText("Between its operands");
            // The "operand" suffix keeps these widget IDs apart from the parent rows drawn in the
            // same section.
            BlendRows("operand", frame.OperandOperation, frame.OperandBlendRadius, frame.OperandBlendShape, frame.OperandBlendSteps,
                frame.OperandEdgeSoftness, frame.OperandMaterialBlend, frame.OperandMaterialWidth, _session.SetOperandOperation,
                _session.SetOperandBlendRadius, _session.SetOperandBlendShape, _session.SetOperandBlendSteps, _session.SetOperandEdgeSoftness,
                _session.SetOperandMaterialBlend);
            if (ImGui.Button("Make a group")) Discrete(_session.ConvertCsgToGroup);
        }
        if (frame.CanConvertToCsg && ImGui.Button("Make a CSG")) Discrete(_session.ConvertGroupToCsg);
    }

    /// <summary>One side's combining: its operation, blend radius, shape, steps, edge softness and material blend.</summary>
    void BlendRows(string side, int operation, float radius, int shape, int steps, float softness, int material, float width,
        Action<int> setOperation, Action<float> setRadius, Action<int> setShape, Action<int> setSteps, Action<float> setSoftness,
        Action<int, float> setMaterial)
    {
        // The originals are kept so that picking the entry that is already shown sends nothing.
        var (chosenOperation, chosenShape, chosenMaterial) = (operation, shape, material);
        ImGui.TextUnformatted("Operation");
        ImGui.SetNextItemWidth(-1f);
        if (ImGui.Combo("##operation" + side, ref chosenOperation, BooleanModes, BooleanModes.Length) && chosenOperation != operation)
            Discrete(() => setOperation(chosenOperation));
        ImGui.TextUnformatted("Blend radius");
        ImGui.SetNextItemWidth(-1f);
        // The radius is a by-value parameter, so the drag changes only this call's copy.
        Track(ImGui.DragFloat("##radius" + side, ref radius, 0.01f, 0f, 1000000f, "%.3f"), () => setRadius(Math.Clamp(radius, 0f, 1000000f)));
        ImGui.TextUnformatted("Blend shape");
        ImGui.SetNextItemWidth(-1f);
        if (ImGui.Combo("##shape" + side, ref chosenShape, BlendShapes, BlendShapes.Length) && chosenShape != shape)
            Discrete(() => setShape(chosenShape));
        ImGui.TextUnformatted("Stairs or columns");
        ImGui.SetNextItemWidth(-1f);
        Track(ImGui.SliderInt("##steps" + side, ref steps, 1, 16), () => setSteps(Math.Clamp(steps, 1, 16)));
        ImGui.TextUnformatted("Edge softness (detail modes)");
        ImGui.SetNextItemWidth(-1f);
        Track(ImGui.SliderFloat("##softness" + side, ref softness, 0f, 1f, "%.2f"), () => setSoftness(Math.Clamp(softness, 0f, 1f)));
        ImGui.TextUnformatted("Material blend");
        ImGui.SetNextItemWidth(-1f);
        if (ImGui.Combo("##material" + side, ref chosenMaterial, MaterialBlends, MaterialBlends.Length) && chosenMaterial != material)
            Discrete(() => setMaterial(chosenMaterial, width));
        ImGui.TextUnformatted("Material blend width (0 uses the blend radius)");
        ImGui.SetNextItemWidth(-1f);
        // A width of 0 is allowed; the label says that value falls back to the blend radius.
        Track(ImGui.DragFloat("##materialwidth" + side, ref width, 0.01f, 0f, 1000000f, "%.3f"), () => setMaterial(material, Math.Clamp(width, 0f, 1000000f)));
    }

    /// <summary>A primitive's elongation, and the twist, bend, taper, noise and copies of the selection's deformation.</summary>
    void DeformSection(EditorFrame frame)
    {
        // Elongation is shown only when the frame allows it; the deformation rows below are shown
        // either way.
        if (frame.CanElongate)
        {
            var elongation = frame.Elongation;
            ImGui.TextUnformatted("Elongation X / Y / Z");
            ImGui.SetNextItemWidth(-1f);
            Track(ImGui.DragFloat3("##elongation", ref elongation, 0.01f, 0f, 1000000f, "%.3f"),
                () => _session.SetElongation(Vector3.Clamp(elongation, Vector3.Zero, new Vector3(1000000f))));
        }
        var values = frame.Deformation;
        // Twenty values are needed, because slots 0 to 18 feed the rows and slot 19 holds the ring
        // axis. A shorter array skips the rows, the axis combo and the help text.
        if (values.Length < 20) return;
        foreach (var (label, first, count, speed, least, most, whole) in DeformationRows)
        {
            // A one-value row fills all three components, but only X is edited and read back.
            var part = count == 3 ? new Vector3(values[first], values[first + 1], values[first + 2]) : new Vector3(values[first]);
            // Rows of whole counts show no decimals.
            var format = whole ? "%.0f" : "%.3f";
            ImGui.TextUnformatted(label);
            ImGui.SetNextItemWidth(-1f);
            // Each row's first slot is distinct, so "##deform" plus that number gives a unique ID.
            Track(count == 3 ? ImGui.DragFloat3("##deform" + first, ref part, speed, least, most, format)
                : ImGui.DragFloat("##deform" + first, ref part.X, speed, least, most, format), () =>
            {
                // The whole array is sent with only this row's slots replaced; the clone leaves
                // the frame's array untouched.
                var changed = (float[])values.Clone();
                for (var index = 0; index < count; index++)
                    changed[first + index] = whole ? MathF.Round(Math.Clamp(part[index], least, most)) : Math.Clamp(part[index], least, most);
                _session.SetDeformation(changed);
            });
        }
        // The axis is stored as a float and cast back to an index for the combo.
        var axis = (int)values[19];
        ImGui.SetNextItemWidth(-1f);
        if (ImGui.Combo("##ringaxis", ref axis, RingAxes, RingAxes.Length) && axis != (int)values[19])
        {
            var changed = (float[])values.Clone();
            changed[19] = axis;
            Discrete(() => _session.SetDeformation(changed));
        }
        ImGui.TextWrapped("Shapes the object along its own axes: twist, bend and taper per unit of length, a surface noise, and copies along the axes and round a ring.");
    }

    /// <summary>The selected text's words, font, letter height, depth, style and alignment.</summary>
    void TextSection(EditorText text)
    {
        var words = text.Text;
        // Each text edit sends a copy of the record with one field replaced. The buffer limit of
        // 1024 caps the text's length.
        Track(ImGui.InputTextMultiline("##text", ref words, 1024, new Vector2(-1f, 60f)), () => _session.SetText(text with { Text = words }));
        ImGui.TextUnformatted("Font");
        ImGui.SetNextItemWidth(-1f);
        // ListFonts is called only while the combo is open, and EndCombo is reached only in that
        // case.
        if (ImGui.BeginCombo("##font", text.Font))
        {
            foreach (var font in _session.ListFonts())
                if (ImGui.Selectable(font, font == text.Font) && font != text.Font) Discrete(() => _session.SetText(text with { Font = font }));
            ImGui.EndCombo();
        }
        var (size, depth, bold, italic, alignment) = (text.Size, text.Depth, text.Bold, text.Italic, text.Alignment);
        ImGui.TextUnformatted("Letter height");
        ImGui.SetNextItemWidth(-1f);
        Track(ImGui.DragFloat("##textsize", ref size, 0.01f, 0.0001f, 1000000f, "%.3f"), () => _session.SetText(text with { Size = Math.Clamp(size, 0.0001f, 1000000f) }));
        ImGui.TextUnformatted("Depth");
        ImGui.SetNextItemWidth(-1f);
        // The depth's range is twice that of the letter height, at both ends.
        Track(ImGui.DragFloat("##textdepth", ref depth, 0.01f, 0.0002f, 2000000f, "%.3f"), () => _session.SetText(text with { Depth = Math.Clamp(depth, 0.0002f, 2000000f) }));
        if (ImGui.Checkbox("Bold", ref bold)) Discrete(() => _session.SetText(text with { Bold = bold }));
        ImGui.SameLine();
        if (ImGui.Checkbox("Italic", ref italic)) Discrete(() => _session.SetText(text with { Italic = italic }));
        ImGui.SetNextItemWidth(-1f);
        if (ImGui.Combo("##alignment", ref alignment, TextAlignments, TextAlignments.Length) && alignment != text.Alignment)
            Discrete(() => _session.SetText(text with { Alignment = alignment }));
    }

    /// <summary>The sweep's curve strength, each path point's place, width and twist, and a wall to make it a tube.</summary>
    void SweepSection(EditorSweep sweep)
    {
        var strength = sweep.Strength;
        ImGui.TextUnformatted("Curve strength");
        ImGui.SetNextItemWidth(-1f);
        Track(ImGui.SliderFloat("##sweepstrength", ref strength, 0f, 1f, "%.2f"), () => _session.SetSweepStrength(Math.Clamp(strength, 0f, 1f)));
        // PointScales and Twists are indexed with the path's index, so they must be at least as
        // long as Path.
        for (var index = 0; index < sweep.Path.Length; index++)
        {
            // The closures capture "at" rather than the shared loop variable, so each one keeps
            // its own point's index.
            var (at, point, scale, twist) = (index, sweep.Path[index], sweep.PointScales[index], sweep.Twists[index]);
            // The ID scope lets every point reuse "##point", "##width" and "##twist"; PopID must
            // match it.
            ImGui.PushID(index);
            ImGui.TextUnformatted($"Point {index + 1}");
            ImGui.SetNextItemWidth(-1f);
            Track(ImGui.DragFloat3("##point", ref point, 0.01f, 0f, 0f, "%.3f"), () => _session.SetSweepPoint(at, point));
            ImGui.SetNextItemWidth(120f);
            Track(ImGui.DragFloat("##width", ref scale, 0.01f, 0.001f, 1000000f, "width %.3f"), () => _session.SetSweepPointScale(at, Math.Clamp(scale, 0.001f, 1000000f)));
            ImGui.SameLine();
            ImGui.SetNextItemWidth(120f);
            Track(ImGui.DragFloat("##twist", ref twist, 1f, -3600f, 3600f, "twist %.0f deg"), () => _session.SetSweepPointTwist(at, Math.Clamp(twist, -3600f, 3600f)));
            ImGui.PopID();
        }
        ImGui.SetNextItemWidth(120f);
        // The drag writes straight into the field, with no Track, because nothing is sent until
        // the button is pressed.
        ImGui.DragFloat("##sweepwall", ref _sweepWall, 0.01f, 0.01f, 1000f, "wall %.3f");
        ImGui.SameLine();
        // A sweep with inner points already has a wall, so the button's label changes. Math.Max
        // keeps at least 0.01 even if a smaller value was typed.
        if (ImGui.Button(sweep.Inner.Length > 0 ? "Set the wall" : "Make a tube")) TryAction(() => _session.SetSweepWall(Math.Max(_sweepWall, 0.01f)));
    }

    /// <summary>The printer's extruder that prints the selected primitive.</summary>
    void ExtruderSection(EditorFrame frame)
    {
        var extruder = frame.Extruder;
        ImGui.SetNextItemWidth(-1f);
        // A pick is sent only when it differs from the frame's extruder.
        if (ImGui.Combo("##extruder", ref extruder, Extruders, Extruders.Length) && extruder != frame.Extruder)
            Discrete(() => _session.SetExtruder(extruder));
        ImGui.TextWrapped("The extruder that prints this shape when the scene is sliced.");
    }
}
