/*
 * Draws the inspector panels for a selected mesh, skinned mesh, rigged node and bone, plus the
 * timeline strip drag and a strip's settings menu. Every panel reads one EditorFrame snapshot and
 * sends changes to _session, using three helpers: Discrete for one-shot choices, Track for drag
 * and slider fields, and TryAction for direct calls. Strip dragging is the one path that spans
 * frames: it is held in _stripDrag between BeginEdit and CommitEdit. Material drops read the
 * shared _dragAsset and _dragMaterial fields, and clip renames read the shared _clipRename field.
 * Value edits rebuild records with `with`, changing one field of the drawn state.
 */
using System.Numerics;
using System.Text.Json;
using Hexa.NET.ImGui;
using Hexa.NET.ImGuizmo;
using Vortice.Direct3D11;
using Vortice.Mathematics;
using ImGui = Hexa.NET.ImGui.ImGui;

namespace BradeZo.UiInterop;

public sealed partial class ImGuiPrototypeLayer : IDisposable
{
    /// <summary>
    /// Handles dragging one end of a timeline strip, and works on whatever ImGui item was submitted
    /// just before it. The drag is keyed by mesh, strip index and which end, so that only the
    /// handle that started the drag reacts to it. The offset is always measured from the mouse X
    /// and the strip as they were at the start, never from the last frame, so rounding does not
    /// build up.
    /// </summary>
    private void DragStrip(EditorFrame frame, Guid mesh, int index, EditorStrip strip,
        bool end, float perPixel)
    {
        var io = ImGui.GetIO();
        // On the first frame of the drag, the strip's character is selected. The drag is recorded
        // only when the session agrees to open an edit, so a refused BeginEdit starts no drag from
        // this press.
        if (ImGui.IsItemActivated())
        {
            SelectCharacter(frame, mesh);
            if (_session.BeginEdit()) _stripDrag = (mesh, index, end, io.MousePos.X, strip);
        }
        if (ImGui.IsItemActive() && _stripDrag is { } drag
            && drag.Mesh == mesh && drag.Index == index && drag.End == end)
        {
            // Snapping is one timeline frame long, and the Math.Max keeps a rate of zero or below
            // from dividing by zero. For example, at 24 fps the snap is 1/24 s; a 30 px move at
            // 0.01 s per pixel gives 0.3 s, which is 7.2 frames, rounded to 7, about 0.292 s.
            float snap = 1f / Math.Max(frame.TimelineFps, 1);
            float delta = MathF.Round((io.MousePos.X - drag.MouseX) * perPixel / snap) * snap;
            // The end handle changes Length and never lets it go below one snap. The start handle
            // moves Start and never lets it go before zero. Either way, the other fields come from
            // the strip as it was at the start of the drag.
            EditorStrip next = end
                ? drag.Start with { Length = Math.Max(snap, drag.Start.Length + delta) }
                : drag.Start with { Start = Math.Max(0f, drag.Start.Start + delta) };
            // The session is called only when the snapped result differs from the strip shown, so
            // frames where the mouse stays within one snap send nothing.
            if (next != strip) TryAction(() => _session.SetStrip(index, next));
        }
        // Releasing the handle clears the drag and commits the edit opened by BeginEdit, so the
        // whole drag ends as a single edit.
        if (ImGui.IsItemDeactivated() && _stripDrag is { } ended
            && ended.Mesh == mesh && ended.Index == index && ended.End == end)
        {
            _stripDrag = null;
            TryAction(_session.CommitEdit);
        }
    }

    /// <summary>One strip's exact settings, for the strip's popup: its clip, where it starts, how
    /// long it lasts, how much of the clip it skips, the play speed, whether it repeats to fill the
    /// strip and whether it plays in place.</summary>
    private void StripMenu(EditorCharacter character, int index)
    {
        // The strip is read once here, and every change below is built from this copy with one
        // field replaced.
        EditorStrip strip = character.Strips[index];
        ImGui.TextDisabled("Strip " + (index + 1));
        // The clip, as a menu of the character's own.
        string clipName = strip.Clip < character.Clips.Length ? character.Clips[strip.Clip].Name : "?";
        ImGui.SetNextItemWidth(180);
        if (ImGui.BeginCombo("Clip", clipName))
        {
            for (int i = 0; i < character.Clips.Length; i++)
            {
                // The loop variable is copied so that the lambda holds this row's index, even if
                // it runs after the loop has moved on.
                int chosen = i;
                if (ImGui.Selectable(character.Clips[i].Name, i == strip.Clip))
                    Discrete(() => _session.SetStrip(index, strip with { Clip = chosen }));
            }
            ImGui.EndCombo();
        }
        // The numbers commit when the field is left, and are one undo step (Track).
        float start = strip.Start;
        // Each numeric field clamps again inside its lambda, so the stored value keeps the same
        // floor, or range for Speed, whatever the widget hands back.
        ImGui.SetNextItemWidth(180);
        Track(ImGui.DragFloat("Start", ref start, 0.01f, 0f, 1e6f, "%.2f s"),
            () => _session.SetStrip(index, strip with { Start = Math.Max(0f, start) }));
        float length = strip.Length;
        ImGui.SetNextItemWidth(180);
        Track(ImGui.DragFloat("Length", ref length, 0.01f, 0.01f, 1e6f, "%.2f s"),
            () => _session.SetStrip(index, strip with { Length = Math.Max(0.01f, length) }));
        float trim = strip.Trim;
        ImGui.SetNextItemWidth(180);
        Track(ImGui.DragFloat("Trim", ref trim, 0.01f, 0f, 1e6f, "%.2f s"),
            () => _session.SetStrip(index, strip with { Trim = Math.Max(0f, trim) }));
        // IsItemHovered refers to the last item drawn, so this tooltip belongs to the Trim field.
        if (ImGui.IsItemHovered()) ImGui.SetTooltip("How far into the clip the strip begins.");
        float speed = strip.Speed;
        ImGui.SetNextItemWidth(180);
        Track(ImGui.DragFloat("Speed", ref speed, 0.005f, 0.01f, 100f, "%.2fx"),
            () => _session.SetStrip(index, strip with { Speed = Math.Clamp(speed, 0.01f, 100f) }));
        // The discrete options commit straight away.
        bool repeats = strip.Repeats;
        if (ImGui.Checkbox("Repeat to fill", ref repeats))
            Discrete(() => _session.SetStrip(index, strip with { Repeats = repeats }));
        if (ImGui.IsItemHovered()) ImGui.SetTooltip(
            "When the clip runs out before the strip ends, it starts again (a walk cycle), carrying on from where it got to.");
        bool inPlace = strip.InPlace;
        if (ImGui.Checkbox("In place", ref inPlace))
            Discrete(() => _session.SetStrip(index, strip with { InPlace = inPlace }));
        if (ImGui.IsItemHovered()) ImGui.SetTooltip(
            "Leaves out the ground the clip covers: a walk walks on the spot.\n" +
            "Otherwise the character travels, and the next strip carries on from where it got to.");
        // The fit button is offered only when the clip index is valid and the clip has a positive
        // duration.
        if (character.Clips.Length > strip.Clip && character.Clips[strip.Clip].Duration > 0)
        {
            // Length that plays the clip once at the current trim and speed.
            if (ImGui.SmallButton("Fit the clip"))
            {
                // The fit is the time the untrimmed rest of the clip takes at this speed. For
                // example, a 2.4 s clip with 0.4 s trimmed at speed 0.5 gives (2.4 − 0.4) / 0.5 =
                // 4 s. If the trim passes the end of the clip, the result is negative and becomes
                // 0.01.
                float fit = Math.Max(0.01f,
                    (character.Clips[strip.Clip].Duration - strip.Trim) / strip.Speed);
                Discrete(() => _session.SetStrip(index, strip with { Length = fit }));
            }
            if (ImGui.IsItemHovered())
                ImGui.SetTooltip("Makes the strip as long as the clip takes to play once.");
        }
        ImGui.SameLine();
        if (ImGui.SmallButton("Remove"))
        {
            // After a removal this index may name another strip or none, so the menu is closed
            // rather than drawn again for it.
            Discrete(() => _session.RemoveStrip(index));
            ImGui.CloseCurrentPopup();
        }
    }

    /// <summary>The display name of a node in the frame's list, for an id selection.</summary>
    private static string NodeName(EditorFrame frame, Guid id)
    {
        // Scans the frame's nodes and returns the first whose id matches. An id that is not in the
        // list shows "(not listed)".
        foreach (var node in frame.Nodes)
            if (node.Id == id) return node.Name;
        return "(not listed)";
    }

    /// <summary>One chosen skinned mesh's skeleton settings: the bone the surface follows, the
    /// sharpness of the joints and how many bones deep it bends.</summary>
    private void SkinInspector(EditorFrame frame)
    {
        ImGui.TextUnformatted("Skeleton");
        ImGui.SetNextItemWidth(-1);
        // Guid.Empty means the mesh has no skeleton, and the label shows "None" for it.
        if (ImGui.BeginCombo("##skinroot", frame.SkinRoot == Guid.Empty
            ? "None" : NodeName(frame, frame.SkinRoot)))
        {
            if (ImGui.Selectable("None", frame.SkinRoot == Guid.Empty))
                Discrete(() => _session.SetSkin(Guid.Empty, frame.SkinSharpness));
            foreach (var bone in frame.Bones)
            {
                // The id comes from the bone's Guid, so two bones with the same name still make
                // distinct ImGui items.
                ImGui.PushID(bone.Id.GetHashCode());
                if (ImGui.Selectable(NodeName(frame, bone.Id), bone.Id == frame.SkinRoot))
                    Discrete(() => _session.SetSkin(bone.Id, frame.SkinSharpness));
                ImGui.PopID();
            }
            ImGui.EndCombo();
        }
        bool bound = frame.SkinRoot != Guid.Empty;
        // Sharpness and depth mean nothing without a bound bone, so both are greyed out until one
        // is chosen.
        ImGui.BeginDisabled(!bound);
        ImGui.TextUnformatted("Sharpness");
        ImGui.SetNextItemWidth(-1);
        float sharpness = frame.SkinSharpness;
        Track(ImGui.SliderFloat("##skinsharpness", ref sharpness, 1f, 8f, "%.1f"),
            () => _session.SetSkin(frame.SkinRoot, Math.Clamp(sharpness, 1f, 8f)));
        ImGui.TextUnformatted("Bones deep");
        ImGui.SetNextItemWidth(-1);
        int depth = frame.SkinDepth;
        // At 0 the slider shows "all" instead of a number, so the format string is chosen from the
        // current value.
        Track(ImGui.SliderInt("##skindepth", ref depth, 0, 8, depth == 0 ? "all" : "%d"),
            () => _session.SetSkinDepth(Math.Clamp(depth, 0, 32)));
        // This tooltip attaches to the depth slider, the item drawn just before it.
        if (ImGui.IsItemHovered())
            ImGui.SetTooltip("How many bones below the chosen bone bend this surface: all of them, or only the first few. " +
                             "A body part skinned to the bone above its own, one deep, bends at that joint and is never pulled about by bones further off.");
        ImGui.EndDisabled();
        ImGui.TextWrapped("The surface follows the chosen bone and the bones inside it. The part beside a bone moves with that bone unchanged; the shape bends only around the joints, like a mitre. The pose the bones have without keys or IK is the one the surface was made in. Low sharpness bends a joint over a long stretch; high sharpness creases it.");
    }

    /// <summary>One chosen mesh's attribute editor: its source, its clips and their strips, its
    /// shading and its materials.</summary>
    private void MeshInspector(EditorFrame frame)
    {
        ImGui.TextWrapped(frame.MeshSummary);
        ImGui.TextDisabled(frame.MeshSource);
        ImGui.SeparatorText("Animations");
        if (ImGui.Button("Add animation file...")) TryAction(() => _session.Command("import_animation"));
        if (ImGui.IsItemHovered())
            ImGui.SetTooltip("Adds an animation file (an FBX exported without the mesh, as Unity and Mixamo give them) " +
                             "to this character's clips, and places it on the timeline after its last strip.");
        for (int ci = 0; ci < frame.MeshClips.Length; ci++)
        {
            var clip = frame.MeshClips[ci];
            int clipIndex = ci;
            // Clip rows use ids from 2000 and strip rows use ids from 3000, which keeps their
            // widget ids apart within one window.
            ImGui.PushID(2000 + ci);
            string name = clip.Name;
            ImGui.SetNextItemWidth(130);
            // InputText reports every keystroke, and each one is kept in the shared _clipRename
            // field. Only one text field can be active at a time, so one field is enough for all
            // rows.
            if (ImGui.InputText("##clipname", ref name, 200)) _clipRename = name;
            // The rename is sent only when the field is left after an edit and the text is not
            // blank once trimmed. An emptied name is therefore dropped and the old name stays.
            if (ImGui.IsItemDeactivatedAfterEdit() && _clipRename.Trim().Length > 0)
            {
                // The text is copied before the lambda is built, so later typing into the shared
                // field cannot change what gets renamed.
                string renamed = _clipRename;
                Discrete(() => _session.RenameClip(clipIndex, renamed));
            }
            ImGui.SameLine();
            // A non-empty Problem marks a clip that failed to load. The row shows the error as a
            // tooltip instead of the duration, and the Place button is disabled.
            if (clip.Problem.Length > 0)
            {
                ImGui.TextColored(new Vector4(1f, 0.5f, 0.4f, 1f), "cannot be read");
                if (ImGui.IsItemHovered()) ImGui.SetTooltip(clip.Problem);
            }
            else
            {
                ImGui.TextDisabled($"{clip.Duration:0.##} s");
                if (ImGui.IsItemHovered())
                    ImGui.SetTooltip($"{clip.Source}\n{clip.Matched} joints matched by name.");
            }
            ImGui.SameLine();
            ImGui.BeginDisabled(clip.Problem.Length > 0);
            // The new strip starts at the playhead time carried by this frame.
            if (ImGui.SmallButton("Place")) Discrete(() => _session.AddStrip(clipIndex, frame.Time));
            if (ImGui.IsItemHovered()) ImGui.SetTooltip("Places the clip on the timeline at the playhead.");
            ImGui.EndDisabled();
            ImGui.SameLine();
            if (ImGui.SmallButton("Remove")) Discrete(() => _session.RemoveClip(clipIndex));
            if (ImGui.IsItemHovered())
                ImGui.SetTooltip("Removes the clip and its strips (the file stays on disk).");
            ImGui.PopID();
        }
        if (frame.MeshStrips.Length > 0)
        {
            // A character is built from the selected mesh's clips and strips so that StripMenu,
            // which works on a character, can show each strip here as well.
            var ch = new EditorCharacter(frame.SelectionId, frame.SelectionName,
                frame.MeshClips, frame.MeshStrips);
            for (int k = 0; k < frame.MeshStrips.Length; k++)
            {
                ImGui.PushID(3000 + k);
                var strip = frame.MeshStrips[k];
                // This uses the same out-of-range guard as StripMenu, and a bad clip index reads
                // "?".
                string clipName = strip.Clip < frame.MeshClips.Length ? frame.MeshClips[strip.Clip].Name : "?";
                if (ImGui.TreeNode($"{clipName} at {strip.Start:0.##} s##strip"))
                {
                    StripMenu(ch, k);
                    ImGui.TreePop();
                }
                ImGui.PopID();
            }
        }
        ImGui.TextWrapped("Strips play the clips on the timeline (drag them there); where two overlap the later fades in over the overlap. Poses keyed on the bones (P) are added on top of whatever plays.");
        if (ImGui.Button("Save as character asset...")) BeginCharacterFromScene(frame.SelectionId);
        if (ImGui.IsItemHovered()) ImGui.SetTooltip(
            "Keeps this model, its animations, materials and shading in an asset library " +
            "(with copies of the files), to place again in any scene.");
        ImGui.SeparatorText("Shading");
        // The combo has two entries: 0 for the file's normals and 1 for smoothing. It is derived
        // from whether the angle is above zero.
        int smoothMode = frame.MeshSmoothAngle > 0f ? 1 : 0;
        ImGui.SetNextItemWidth(-1);
        // The session is called only when the chosen mode differs from the current one. Switching
        // smoothing on starts at 60 degrees, and switching it off stores 0.
        if (ImGui.Combo("##meshnormals", ref smoothMode, "The model's own normals\0Smoothed by angle\0")
            && (smoothMode > 0) != (frame.MeshSmoothAngle > 0f))
            Discrete(() => _session.SetMeshSmoothing(smoothMode > 0 ? 60 : 0));
        if (ImGui.IsItemHovered()) ImGui.SetTooltip(
            "The model's own normals shade it as it was made. Smoothed by angle makes them again " +
            "from its triangles as posed: edges flatter than the angle are smoothed, sharper ones stay hard.");
        if (frame.MeshSmoothAngle > 0f)
        {
            float angle = frame.MeshSmoothAngle;
            ImGui.SetNextItemWidth(-1);
            // The angle slider clamps to 1..180, so it can never reach 0. Turning smoothing off
            // goes only through the combo above.
            Track(ImGui.SliderFloat("##meshsmoothangle", ref angle, 1f, 180f, "smooth below %.0f deg"),
                () => _session.SetMeshSmoothing(Math.Clamp(angle, 1f, 180f)));
            if (ImGui.IsItemHovered()) ImGui.SetTooltip(
                "180 smooths every edge (and the model's seams); about 30 to 60 keeps hard edges " +
                "such as a box's corners; near 1 shows every facet.");
        }
        // Materials: a row per slot; a material dragged from the asset strip onto a row goes on
        // that slot.
        if (frame.MeshSlots.Length > 0)
        {
            ImGui.SeparatorText("Materials");
            foreach (var slot in frame.MeshSlots)
            {
                // Rows are told apart by slot index, so slots with the same name do not share
                // widget ids.
                ImGui.PushID(slot.Index);
                var swatch = new Vector4(slot.Material.Color, 1f);
                ImGui.ColorButton("##swatch", swatch, ImGuiColorEditFlags.NoTooltip,
                    new Vector2(RulerHeight, RulerHeight));
                ImGui.SameLine();
                ImGui.AlignTextToFramePadding();
                ImGui.TextUnformatted(slot.Changed ? slot.Name + " *" : slot.Name);
                if (ImGui.IsItemHovered())
                    ImGui.SetTooltip(slot.Changed
                        ? "The mesh's own material (the file's is kept: Revert brings it back)."
                        : "The material as the file has it.");
                // The drop target attaches to the slot's name text, the last item drawn. A payload
                // of any other type gives a null result and is ignored.
                if (ImGui.BeginDragDropTarget())
                {
                    var accept = ImGui.AcceptDragDropPayload(MaterialPayload);
                    // The material is applied only on delivery, meaning on release, and only when
                    // a dragged asset path is held and marked as a material.
                    if (!accept.IsNull && accept.IsDelivery() && _dragAsset is { } path && _dragMaterial)
                    {
                        // The dragged path is cleared before the call is queued, so a single drop
                        // applies once.
                        _dragAsset = null;
                        // The slot index and the mesh id are copied into locals so that the lambda
                        // keeps this row's values.
                        int materialSlot = slot.Index;
                        Guid mesh = frame.SelectionId;
                        TryAction(() => _session.ApplyMeshMaterial(path, mesh, materialSlot));
                    }
                    ImGui.EndDragDropTarget();
                }
                ImGui.SameLine();
                if (ImGui.SmallButton("Edit...")) BeginMeshSlotMaterial(slot);
                ImGui.SameLine();
                if (ImGui.SmallButton("Save...")) BeginSaveMaterial(slot.Material, slot.Name);
                if (ImGui.IsItemHovered()) ImGui.SetTooltip("Save this material to an asset library, to use on other meshes and shapes.");
                // Revert is shown only for slots whose material has been changed from the file's.
                if (slot.Changed)
                {
                    ImGui.SameLine();
                    int materialSlot = slot.Index;
                    if (ImGui.SmallButton("Revert")) Discrete(() => _session.ResetMeshMaterial(materialSlot));
                }
                ImGui.PopID();
            }
            ImGui.TextWrapped("Drag a material from the asset strip onto a row here, or onto the mesh in the view " +
                              "(it goes on the material under the mouse); onto the mesh in the scene list it goes on every one.");
        }
        ImGui.TextWrapped("The mesh moves with the bones of its skeleton (the group it was imported into): " +
                          "pose them (P) and key them like any bones. Its materials are the file's. Meshes " +
                          "show in the viewport and in rendered pictures; they are not part of mesh export or " +
                          "slicing, and they do not cast shadows in the viewport.");
    }

    /// <summary>A combo over the scene's nodes for one node to bind, with None: the shared menu the
    /// constraint rows and the IK pole open. Choosing commits one discrete edit.</summary>
    private void NodeCombo(EditorFrame frame, string id, Guid current, Action<Guid> pick)
    {
        // The label is "None" for an empty id, or "(not listed)" when the id has no node in the
        // list. The name loop does not break, so with repeated ids the last match wins.
        string label = "None";
        if (current != Guid.Empty)
        {
            label = "(not listed)";
            foreach (var node in frame.Nodes)
                if (node.Id == current) label = node.Name;
        }
        ImGui.SetNextItemWidth(-1);
        // EndCombo may only follow a BeginCombo that returned true, so a closed combo returns
        // here.
        if (!ImGui.BeginCombo(id, label)) return;
        if (ImGui.Selectable("None", current == Guid.Empty)) Discrete(() => pick(Guid.Empty));
        foreach (var node in frame.Nodes)
        {
            // The node being edited and depth-0 nodes are left out, so a node cannot bind to
            // itself or to the scene root.
            if (node.Id == frame.SelectionId || node.Depth == 0) continue;
            ImGui.PushID(node.Id.GetHashCode());
            // Every pick, including None, goes through Discrete, so the callers' pick lambdas do
            // not wrap themselves.
            if (ImGui.Selectable(node.Name, node.Id == current)) Discrete(() => pick(node.Id));
            ImGui.PopID();
        }
        ImGui.EndCombo();
    }

    /// <summary>One node's rig and constraints: the rotation limits and the constraint rows.</summary>
    private void RigInspector(EditorFrame frame)
    {
        var rig = frame.Rig;
        bool limited = rig.Limited;
        if (ImGui.Checkbox("Limit rotation", ref limited))
            Discrete(() => _session.SetRig(rig with { Limited = limited }));
        if (ImGui.IsItemHovered())
            ImGui.SetTooltip("Holds this node's turn (in degrees, as the Rotation field shows it) " +
                             "between the least and most below, after keys, IK and constraints: " +
                             "a knee or elbow that cannot bend backwards.");
        // The limit fields are drawn only while limits are on. Turning limits off keeps the stored
        // ranges.
        if (rig.Limited)
        {
            var min = rig.LimitMin;
            var max = rig.LimitMax;
            ImGui.TextUnformatted("Least X / Y / Z");
            ImGui.SetNextItemWidth(-1);
            // Least is clamped to ±360 and then held component by component at or below the stored
            // Most. For example, with Most X at 90, dragging Least X to 120 stores 90.
            Track(ImGui.DragFloat3("##limitmin", ref min, 0.5f, -360f, 360f, "%.0f"),
                () => _session.SetRig(rig with {
                    LimitMin = Vector3.Min(Vector3.Clamp(min, new Vector3(-360), new Vector3(360)), rig.LimitMax) }));
            ImGui.TextUnformatted("Most X / Y / Z");
            ImGui.SetNextItemWidth(-1);
            // Most is treated the same way in reverse: it is clamped to ±360 and then kept at or
            // above the stored Least on each axis.
            Track(ImGui.DragFloat3("##limitmax", ref max, 0.5f, -360f, 360f, "%.0f"),
                () => _session.SetRig(rig with {
                    LimitMax = Vector3.Max(Vector3.Clamp(max, new Vector3(-360), new Vector3(360)), rig.LimitMin) }));
        }
        ImGui.Separator();
        // Constraints: their target is picked from the scene's nodes.
        var constraints = rig.Constraints;
        for (int i = 0; i < constraints.Length; i++)
        {
            int at = i;
            var constraint = constraints[i];
            // Constraint rows use ids from 1000 so that their widgets stay apart from each other
            // and from the other inspectors' rows.
            ImGui.PushID(1000 + i);
            int kind = constraint.Kind;
            ImGui.SetNextItemWidth(-60);
            // Kind is an index into ConstraintNames, and the session is called only when the
            // choice actually changes.
            if (ImGui.Combo("##kind", ref kind, ConstraintNames, ConstraintNames.Length) && kind != constraint.Kind)
                Discrete(() => _session.SetRig(rig with {
                    Constraints = Replaced(constraints, at, constraint with { Kind = kind }) }));
            ImGui.SameLine();
            // Remove builds a new array without this row, so the indices of the rows after it
            // shift down by one.
            if (ImGui.Button("Remove")) Discrete(() => _session.SetRig(rig with {
                Constraints = constraints.Where((_, i) => i != at).ToArray() }));
            // The target picker is the shared NodeCombo, so the bound node cannot be the selected
            // node or the scene root.
            NodeCombo(frame, "##target", constraint.Target, id => _session.SetRig(rig with {
                Constraints = Replaced(constraints, at, constraint with { Target = id }) }));
            float influence = constraint.Influence;
            ImGui.SetNextItemWidth(-1);
            Track(ImGui.SliderFloat("##influence", ref influence, 0f, 1f, "influence %.2f"),
                () => _session.SetRig(rig with {
                    Constraints = Replaced(constraints, at, constraint with {
                        Influence = Math.Clamp(influence, 0f, 1f) }) }));
            ImGui.Separator();
            ImGui.PopID();
        }
        // Adding is greyed out once there are eight constraints. A new row has kind 0, no target
        // and full influence.
        ImGui.BeginDisabled(constraints.Length >= 8);
        if (ImGui.Button("Add constraint")) Discrete(() => _session.SetRig(rig with {
            Constraints = constraints.Append(new EditorConstraint(0, Guid.Empty, 1f)).ToArray() }));
        ImGui.EndDisabled();
        ImGui.TextWrapped("Look at turns the node to point at its target (a bone its +Y, anything else " +
                          "its +Z, the way a camera looks): eyes, heads, lamps. Copy rotation and copy " +
                          "location make it turn or move with the target. Influence blends from none to " +
                          "all. They apply when the scene is posed, after keys and IK.");
    }

    /// <summary>
    /// Returns a copy of the array with one element replaced and leaves the original untouched. The
    /// frame's array is therefore never changed in place, and the new rig gets its own array. An
    /// index outside the array throws.
    /// </summary>
    private static EditorConstraint[] Replaced(EditorConstraint[] list, int index, EditorConstraint value)
    {
        var next = (EditorConstraint[])list.Clone();
        next[index] = value;
        return next;
    }

    /// <summary>One bone's editor: its length, and its IK: the target, the bones in the chain, the
    /// pole target and whether it takes the target's turn.</summary>
    private void BoneInspector(EditorFrame frame)
    {
        // SetBone takes length, IK target and chain length together. Each control below sends the
        // frame's current values for the two fields it does not change.
        float length = frame.BoneLength;
        int chain = frame.IkChain;
        ImGui.TextUnformatted("Length");
        ImGui.SetNextItemWidth(-1);
        Track(ImGui.DragFloat("##bonelength", ref length, 0.01f, 0.0001f, 1e6f, "%.3f"),
            () => _session.SetBone(Math.Clamp(length, 0.0001f, 1e6f), frame.IkTarget, frame.IkChain));
        ImGui.TextUnformatted("IK target");
        string targetName = "None";
        // This uses the same labelling rule as NodeCombo: "None" for an empty id, and "(not
        // listed)" when the id has no node.
        if (frame.IkTarget != Guid.Empty)
        {
            targetName = "(not listed)";
            foreach (var node in frame.Nodes)
                if (node.Id == frame.IkTarget) targetName = node.Name;
        }
        ImGui.SetNextItemWidth(-1);
        if (ImGui.BeginCombo("##iktarget", targetName))
        {
            if (ImGui.Selectable("None", frame.IkTarget == Guid.Empty))
                Discrete(() => _session.SetBone(frame.BoneLength, Guid.Empty, frame.IkChain));
            foreach (var node in frame.Nodes)
            {
                // The bone cannot chase itself, nor the scene root.
                if (node.Id == frame.SelectionId || node.Depth == 0) continue;
                ImGui.PushID(node.Id.GetHashCode());
                // The node is captured per iteration of the foreach, so each row's lambda binds
                // that row's node.
                if (ImGui.Selectable(node.Name, node.Id == frame.IkTarget))
                    Discrete(() => _session.SetBone(frame.BoneLength, node.Id, frame.IkChain));
                ImGui.PopID();
            }
            ImGui.EndCombo();
        }
        // The chain length, pole target and orient option are greyed out until an IK target is
        // set.
        ImGui.BeginDisabled(frame.IkTarget == Guid.Empty);
        ImGui.TextUnformatted("Bones in the chain");
        ImGui.SetNextItemWidth(-1);
        // The chain counts from 1 to 16 bones, and the lambda clamps to the same range.
        Track(ImGui.DragInt("##ikchain", ref chain, 0.1f, 1, 16),
            () => _session.SetBone(frame.BoneLength, frame.IkTarget, Math.Clamp(chain, 1, 16)));
        var rig = frame.Rig;
        ImGui.TextUnformatted("Pole target");
        // The pole is stored on the rig record, not through SetBone, so it goes through SetRig
        // like the constraints do.
        NodeCombo(frame, "##ikpole", rig.IkPole,
            id => _session.SetRig(rig with { IkPole = id }));
        if (ImGui.IsItemHovered())
            ImGui.SetTooltip("The node the chain bends towards: put it in front of a knee or behind an elbow. " +
                             "Moving it turns the knee or elbow; without one the chain bends the way it was made.");
        bool orient = rig.IkOrient;
        if (ImGui.Checkbox("Takes the target's turn", ref orient))
            Discrete(() => _session.SetRig(rig with { IkOrient = orient }));
        if (ImGui.IsItemHovered())
            ImGui.SetTooltip("This bone (a hand, a foot) turns with its IK target, and the bones above " +
                             "place it: turn the target to lay a foot flat or turn a hand.");
        ImGui.EndDisabled();
        ImGui.TextWrapped("A bone runs along its own +Y and is never scaled: scaling it changes its length. " +
                          "What is inside it moves with it. With a target, this bone and its parent bones turn " +
                          "so that its tip reaches the target.");
        // The closing note depends on pose mode, because moving a bone keys its pose only in pose
        // mode and otherwise changes its rest pose.
        ImGui.TextWrapped(frame.PoseMode
            ? "Pose mode is on: moving this bone keys its pose at this time. Its rest pose, the one a skin was made in, stays."
            : "Moving this bone now changes its rest pose, which bends nothing. Turn on pose mode (P) to pose it. To make a shape bend with it, select the shape and choose this skeleton under Skin.");
    }
}
