/*
 * Draws and edits a camera dolly track, keeps the licence state and its dialog, watermarks the
 * picture while unlicensed, and runs a point-measuring tool. DrawDolly stores in _dollyFrame the
 * frame whose track it drew, and HandleDollyMouse hit-tests and drags points of that frame. A drag
 * opens a session edit with BeginEdit, replaces the whole track on each move from the copy taken
 * at grab time, and commits on release. Licence requests run as a task held in _licenseTask;
 * ReadLicense polls it each call and moves its outcome into _licenseReply, which LicensePopup
 * shows. ProjectWorld and ViewportRay convert between world and window coordinates for both the
 * track and the measuring tool.
 */
using System;
using System.IO;
using System.Linq;
using System.Numerics;
using System.Threading.Tasks;
using Hexa.NET.ImGui;
using Hexa.NET.ImGuizmo;
using Vortice.Direct3D11;
using Vortice.Mathematics;

namespace BradeZo.UiInterop;

public sealed partial class ImGuiPrototypeLayer : IDisposable
{
    /// <summary>
    /// The camera track: the path carried over from the first point to the last, with a
    /// numbered diamond at each point.
    /// </summary>
    private void DrawDolly(EditorFrame frame)
    {
        // _dollyFrame is set only when the frame has a track and can be manipulated;
        // HandleDollyMouse reads it, so a null here also stops points from being grabbed.
        _dollyFrame = frame.Dolly != null && frame.CanManipulate ? frame : null;
        if (_dollyFrame == null || frame.Dolly == null)
        {
            // The highlighted point is cleared when no track is drawn, except during a drag, whose
            // index must survive until release or cancel.
            if (_dollyDrag < 0) _dollyPoint = -1;
            return;
        }
        var track = frame.Dolly.Points;
        // Keeps the selection in range after the track shrinks; an empty track gives -1.
        if (_dollyPoint >= track.Length) _dollyPoint = track.Length - 1;
        var drawList = ImGui.GetBackgroundDrawList();
        drawList.PushClipRect(Viewport.Origin, Viewport.Origin + Viewport.Size, true);
        Vector2 previous = default;
        bool onScreen = false;
        const int steps = 24;
        // Samples 24 steps per span: with 4 points s = 72 and the parameter i * 3 / 72 runs from 0
        // to 3 in steps of 1/24. Math.Max keeps s at 1 for a single point, so the division never
        // divides by zero.
        for (int s = Math.Max(1, (track.Length - 1) * steps), i = 0; i <= s; i++)
        {
            var local = DollyCurve(track, i * (float)(track.Length - 1) / s);
            var world = Vector3.Transform(local, frame.ParentWorld);
            bool visible = ProjectWorld(world, out var point);
            // A segment is drawn only when both ends project in front of the camera, so the path
            // breaks instead of streaking across the view.
            if (visible && onScreen)
            {
                // A wider translucent dark line under a narrower coloured one gives the path an
                // outline.
                drawList.AddLine(previous, point, 0xA0000000u, 4f);
                drawList.AddLine(previous, point, 0xFFFFCC66u, 2f);
            }
            previous = point;
            onScreen = visible;
        }
        for (int i = 0; i < track.Length; i++)
        {
            var world = Vector3.Transform(track[i], frame.ParentWorld);
            if (!ProjectWorld(world, out var point)) continue;
            uint tint = i == _dollyPoint ? 0xFF33AAFF : 0xFFFFCC66;
            var edge = new Vector2[] { point + new Vector2(0, -6), point + new Vector2(6, 0),
                point + new Vector2(0, 6), point + new Vector2(-6, 0) };
            // A black diamond 1.5 px larger on each tip is drawn first as the outline of the
            // coloured one.
            drawList.AddQuadFilled(edge[0] + new Vector2(0, -1.5f), edge[1] + new Vector2(1.5f, 0),
                edge[2] + new Vector2(0, 1.5f), edge[3] + new Vector2(-1.5f, 0), 0xFF000000);
            drawList.AddQuadFilled(edge[0], edge[1], edge[2], edge[3], tint);
            // Labels count from 1 to match the radio buttons in DollyInspector.
            drawList.AddText(point + new Vector2(8, -7), tint, (i + 1).ToString());
        }
        drawList.PopClipRect();
    }
    private bool HandleDollyMouse(Vector2 mouse, int button, bool down)
    {
        // During a drag every event lands here: a left release commits, any other button press
        // cancels, and the rest are treated as moves.
        if (_dollyDrag >= 0)
        {
            if (button == 0 && !down)
            {
                _dollyDrag = -1;
                // The drag index is cleared before committing, so a throwing commit still ends the
                // drag; the failure cancels and reports the message.
                try { _session.CommitEdit(); }
                catch (Exception error) { Cancel(); _session.ReportError(error.Message); }
                return true;
            }
            if (button > 0 && down) { Cancel(); return true; }
            var frame = _dollyFrame;
            // Returns true even when no position can be worked out, so a drag keeps owning the
            // mouse.
            if (_dollyStart == null || frame == null || !ViewportRay(mouse, out var origin, out var direction)) return true;
            // A sheet at the grabbed point, on the view plane, holds the point at the cursor.
            var eye = Vector3.Normalize(Viewport.Target - Viewport.Position);
            float facing = Vector3.Dot(direction, eye);
            // A ray nearly parallel to the view plane has no usable crossing.
            if (MathF.Abs(facing) < 1e-6f) return true;
            // Ray-plane crossing: the plane passes through _dollyGrabbed with the view direction
            // as normal, and t = dot(grabbed - origin, eye) / dot(direction, eye); a grabbed point
            // 10 units ahead on a ray along eye gives t = 10 with a unit direction.
            var world = origin + direction * (Vector3.Dot(_dollyGrabbed - origin, eye) / facing);
            // The crossing is taken back into the parent's local space, where the track's points
            // live.
            if (!Matrix4x4.Invert(frame.ParentWorld, out var parent)) return true;
            // Each move starts from the track saved at grab time, not the latest one, so moves do
            // not build on each other; the clone leaves that saved array unchanged.
            var points = (Vector3[])_dollyStart.Points.Clone();
            points[_dollyDrag] = Vector3.Transform(world, parent);
            var moved = _dollyStart with { Points = points };
            // BeginEdit is asked again on each move, and only a true answer lets SetDolly run.
            TryAction(() => { if (_session.BeginEdit()) _session.SetDolly(moved); });
            return true;
        }
        var current = _dollyFrame;
        // A grab starts only from a fresh left press inside the viewport while no gizmo,
        // navigation, widget, popup or ImGui window has the mouse.
        if (current?.Dolly == null || button != 0 || !down || !Viewport.Contains(mouse)
            || _gizmoUsing || _navigationButton >= 0 || ImGui.IsAnyItemActive()
            || ImGui.IsPopupOpen("", ImGuiPopupFlags.AnyPopup) || ImGui.GetIO().WantCaptureMouse) return false;
        int nearest = -1;
        // range holds a squared pixel distance, so 64 means within 8 px; a later point at an equal
        // distance does not replace an earlier one.
        float range = 64f;
        for (int i = 0; i < current.Dolly.Points.Length; i++)
        {
            if (!ProjectWorld(Vector3.Transform(current.Dolly.Points[i], current.ParentWorld), out var point)) continue;
            float distance = Vector2.DistanceSquared(point, mouse);
            if (distance >= range) continue;
            range = distance;
            nearest = i;
        }
        if (nearest < 0) return false;
        // The clicked frame may be old: take the drag only if the selection and the track
        // are still the ones on screen, so a point never moves on another track.
        var now = _session.Read();
        if (now.SelectionId != current.SelectionId || now.Revision != current.Revision) return false;
        bool began = false;
        // If BeginEdit throws, began stays false and no drag starts.
        TryAction(() => began = _session.BeginEdit());
        if (!began) return false;
        _dollyPoint = nearest;
        _dollyDrag = nearest;
        // The start track and the grabbed point in world space are what every later move is
        // measured from.
        _dollyStart = current.Dolly;
        _dollyMouse = mouse;
        _dollyGrabbed = Vector3.Transform(current.Dolly.Points[nearest], current.ParentWorld);
        // Cleared as the measuring tool does, so this press does not also go on to select a mesh
        // behind the point.
        _pickCandidate = false;
        return true;
    }
    /// <summary>The world point taken back into the selected frame's local coordinates.</summary>
    private static Vector3 IntoTrack(EditorFrame frame, Vector3 world) =>
        Matrix4x4.Invert(frame.ParentWorld, out var parent) ? Vector3.Transform(world, parent) : world;
    /// <summary>The Track section: add or remove the track, and edit each point by hand.</summary>
    private void DollyInspector(EditorFrame frame)
    {
        var dolly = frame.Dolly;
        if (dolly == null)
        {
            ImGui.TextWrapped("A dolly track carries the camera along a path over the timeline, while it turns as you key or move it.");
            if (ImGui.Button("Add dolly track"))
            {
                // Two points, the camera where it is and three units ahead, both on the current timeline.
                var first = IntoTrack(frame, frame.World.Translation);
                // Forward is local +Z carried through the world matrix, normalised and scaled to 3
                // units.
                var next = IntoTrack(frame, frame.World.Translation +
                    Vector3.Normalize(Vector3.TransformNormal(Vector3.UnitZ, frame.World)) * 3f);
                // Math.Max keeps the span positive when the timeline length is zero or negative;
                // the new second point is then selected.
                var start = EditorDolly.Even(new[] { first, next }, 0f, Math.Max(frame.TimelineLength, 0.01f));
                _dollyPoint = 1;
                Discrete(() => _session.SetDolly(start));
            }
            return;
        }
        int points = dolly.Points.Length;
        ImGui.SetNextItemWidth(-1);
        // The clamp keeps the preview index within the first three entries, whatever value Ease
        // holds.
        if (ImGui.BeginCombo("##dollyease", DollyEases[Math.Clamp(dolly.Ease, 0, 2)]))
        {
            for (int i = 0; i < DollyEases.Length; i++)
                if (ImGui.Selectable(DollyEases[i], i == dolly.Ease) && i != dolly.Ease)
                {
                    // Copies the loop variable so the lambda sees this entry's value rather than
                    // the loop's shared variable.
                    int ease = i;
                    Discrete(() => _session.SetDolly(dolly with { Ease = ease }));
                }
            ImGui.EndCombo();
        }
        if (ImGui.IsItemHovered())
            ImGui.SetTooltip("Smooth: the speed changes gradually through the points, starting and stopping gently. Steady: each stretch at its own steady speed.");
        ImGui.TextDisabled("Point: arrives at / holds for (seconds), then where");
        for (int i = 0; i < points; i++)
        {
            ImGui.PushID(i);
            int index = i;
            // A point may not arrive before the previous one has finished its hold; the last point
            // has a practically unbounded upper limit.
            float earliest = i == 0 ? 0f : dolly.Times[i - 1] + dolly.Holds[i - 1];
            float latest = i + 1 < points ? dolly.Times[i + 1] : 1_000_000f;
            float arrive = dolly.Times[i], hold = dolly.Holds[i];
            if (ImGui.RadioButton($"{i + 1}##pick", _dollyPoint == i)) _dollyPoint = i;
            ImGui.SameLine();
            // The times share the room the two boxes do not need; the last point has nothing after.
            float half = (ImGui.GetContentRegionAvail().X - 32f) * 0.5f;
            ImGui.SetNextItemWidth(half);
            // Arrival is capped at latest - hold so its hold ends by the next arrival: next at 5 s
            // with a 1 s hold allows arrival up to 4 s. The arrays are copied so the current
            // record is never changed in place.
            Track(ImGui.DragFloat("##arrive", ref arrive, 0.02f, earliest, latest - hold, "at %.2f s"),
                () => { var times = dolly.Times.ToArray(); times[index] = arrive; _session.SetDolly(dolly with { Times = times }); });
            if (ImGui.IsItemHovered()) ImGui.SetTooltip("When the camera reaches this point. Bringing it closer to the point before makes that stretch faster; further, slower.");
            ImGui.SameLine();
            ImGui.SetNextItemWidth(half);
            // The hold may run at most until the next point arrives.
            Track(ImGui.DragFloat("##hold", ref hold, 0.02f, 0f, latest - arrive, "hold %.2f s"),
                () => { var holds = dolly.Holds.ToArray(); holds[index] = hold; _session.SetDolly(dolly with { Holds = holds }); });
            if (ImGui.IsItemHovered()) ImGui.SetTooltip("How long the camera stops here. Key its rotation through the hold to look round while it is still.");
            ImGui.SameLine();
            // The only point of a track cannot be deleted.
            ImGui.BeginDisabled(points < 2);
            if (ImGui.Button("x"))
            {
                // Keeps every element whose index differs from the one removed.
                static T[] Without<T>(T[] all, int at) => all.Where((_, n) => n != at).ToArray();
                var trimmed = new EditorDolly(Without(dolly.Points, i), Without(dolly.Times, i), Without(dolly.Holds, i), dolly.Ease);
                // The list shrinks by one, so the highest valid index becomes points - 2; with 4
                // points the selection is held to 2 or lower.
                _dollyPoint = Math.Min(_dollyPoint, points - 2);
                Discrete(() => _session.SetDolly(trimmed));
            }
            ImGui.EndDisabled();
            // Only the selected point shows its coordinate editor, in track-local units.
            if (_dollyPoint == i)
            {
                var point = dolly.Points[i];
                ImGui.SetNextItemWidth(-1);
                Track(ImGui.DragFloat3("##dollypoint", ref point, 0.01f),
                    () => { var points = dolly.Points.ToArray(); points[index] = point; _session.SetDolly(dolly with { Points = points }); });
            }
            ImGui.PopID();
        }
        // Adding is disabled once the track has 256 points.
        ImGui.BeginDisabled(points >= 256);
        if (ImGui.Button("Add point at view"))
        {
            // Halfway in time to the next point, or a second after the last one.
            int before = _dollyPoint >= 0 && _dollyPoint < points ? _dollyPoint : points - 1;
            float at = dolly.Times[before] + dolly.Holds[before];
            // A point arriving at 1.5 s with a 0.5 s hold, followed by one at 4 s, gives a new
            // arrival of (2 + 4) / 2 = 3 s.
            float to = before + 1 < points ? (at + dolly.Times[before + 1]) * 0.5f : at + 1f;
            var grown = dolly.Points.ToList(); var times = dolly.Times.ToList(); var holds = dolly.Holds.ToList();
            // The editing view's own position, carried into the track's local space, becomes the
            // new point.
            grown.Insert(before + 1, IntoTrack(frame, Viewport.Position));
            times.Insert(before + 1, to);
            holds.Insert(before + 1, 0f);
            _dollyPoint = before + 1;
            var next = new EditorDolly(grown.ToArray(), times.ToArray(), holds.ToArray(), dolly.Ease);
            Discrete(() => _session.SetDolly(next));
        }
        if (ImGui.IsItemHovered()) ImGui.SetTooltip("A new point where the editing view is looking from, after the chosen one.");
        ImGui.EndDisabled();
        ImGui.SameLine();
        if (ImGui.Button("Even speed")) Discrete(() => _session.SetDolly(EvenSpeed(dolly)));
        if (ImGui.IsItemHovered()) ImGui.SetTooltip("Re-times the points so that the camera moves at one speed from the first to the last, keeping the holds and the start and end times.");
        ImGui.SameLine();
        // The selection is dropped along with the track.
        if (ImGui.Button("Remove track")) { _dollyPoint = -1; Discrete(() => _session.SetDolly(null)); }
        ImGui.TextWrapped("The camera reaches each point at its time, faster or slower between them as it must, and stops for each hold. Turn it freely: rotation keys and the gizmo still work, also during a hold. Moving the camera moves the whole track; drag a point in the view to reshape it.");
    }
    /// <summary>
    /// The same path with its times redone so the camera covers similar distances at equal
    /// speed: each stretch's share of the time follows its share of the path's length. Holds,
    /// the start and the end stay where they are.
    /// </summary>
    public static EditorDolly EvenSpeed(EditorDolly dolly)
    {
        int points = dolly.Points.Length;
        // With fewer than two points there is no stretch to re-time.
        if (points < 2) return dolly;
        // Moving time is the whole span minus the holds of every point but the last: times 0 to 10
        // with holds 1 and 2 leave 7 s of travel.
        float time = dolly.Times[^1] - dolly.Times[0], length = 0f;
        for (int i = 0; i + 1 < points; i++)
        {
            time -= dolly.Holds[i];
            length += DollyCurveLength(dolly.Points, i);
        }
        // Holds longer than the span would leave negative travel time, so it is held at zero.
        time = Math.Max(time, 0f);
        var times = new float[points];
        times[0] = dolly.Times[0];
        for (int i = 1; i < points; i++)
            times[i] = times[i - 1] + dolly.Holds[i - 1]
                       + (length > 0 ? time * DollyCurveLength(dolly.Points, i - 1) / length : time / (points - 1));
        return dolly with { Times = times };
    }
    private static float DollyCurveLength(Vector3[] points, int span)
    {
        // Sums 48 chords along the curve from span to span + 1; a chord sum comes out slightly
        // shorter than the true curve.
        const int steps = 48;
        float length = 0f;
        var previous = DollyCurve(points, span);
        for (int i = 1; i <= steps; i++)
        {
            var point = DollyCurve(points, span + i / (float)steps);
            length += Vector3.Distance(previous, point);
            previous = point;
        }
        return length;
    }
    /// <summary>Reads the persisted licence; a reader fault is shown rather than allowed to spread.</summary>
    private void ReadLicense()
    {
        // A throwing reader is replaced by a NotConfigured licence carrying the message, which
        // also disables the key and check controls in LicensePopup.
        try { _license = _session.ReadLicense(); }
        catch (Exception error) { _license = new EditorLicense(false, "NotConfigured", error.Message, ""); }
        var task = _licenseTask;
        // Any pending licence request is polled here; nothing changes until it finishes.
        if (task is null || !task.IsCompleted) return;
        // Success shows the returned text; a fault shows its innermost message; a cancelled task
        // has no exception and falls back to the fixed text.
        _licenseReply = task.IsCompletedSuccessfully ? task.Result : task.Exception?.GetBaseException().Message ?? "The website could not be reached.";
        // Clearing the task ends the working state in LicensePopup.
        _licenseTask = null;
    }
    /// <summary>True when exports are allowed; otherwise points the manager out with a reason.</summary>
    private bool Licensed(string what)
    {
        if (_license.Licensed) return true;
        OpenLicense($"{what} needs a licence.");
        return false;
    }
    private void OpenLicense(string reason)
    {
        _licenseReason = reason;
        _licenseReply = "";
        _confirmDeactivate = false;
        // Opening is deferred to LicensePopup, which calls OpenPopup from the same place as
        // BeginPopupModal.
        _openLicense = true;
    }
    /// <summary>A line at the top of View and File while there is no licence behind the picture.</summary>
    private void LicenseNotice()
    {
        if (_license.Licensed) return;
        ImGui.PushStyleColor(ImGuiCol.Text, new Vector4(0.98f, 0.72f, 0.35f, 1f));
        ImGui.TextUnformatted(_license.State == "NeedsOnlineCheck"
            ? "Licence needs checking online: exports are off, renders are watermarked."
            : "Unlicensed: exports are off, renders are watermarked.");
        ImGui.PopStyleColor();
        ImGui.SameLine();
        if (ImGui.SmallButton("Licence...")) OpenLicense("");
        ImGui.SameLine();
        ImGui.TextDisabled("|");
        // Ends on SameLine so the next item continues the row after the divider.
        ImGui.SameLine();
    }
    private void Run(Func<Task<string>> work)
    {
        _licenseReply = "";
        // work() can throw before any task exists; that message is shown at once and no task is
        // stored.
        try { _licenseTask = work(); }
        catch (Exception error) { _licenseReply = error.Message; }
    }
    /// <summary>The manager window: the key, activating, re-checking and freeing a seat.</summary>
    private void LicensePopup()
    {
        if (_openLicense)
        {
            ImGui.OpenPopup("Licence");
            _openLicense = false;
        }
        if (!ImGui.BeginPopupModal("Licence", ImGuiWindowFlags.AlwaysAutoResize))
            return;
        // Controls stay disabled while a request is pending or the licence reports itself busy.
        bool working = _licenseTask != null || _license.Busy;
        if (_licenseReason.Length > 0)
        {
            ImGui.PushStyleColor(ImGuiCol.Text, new Vector4(0.98f, 0.72f, 0.35f, 1f));
            ImGui.TextUnformatted(_licenseReason);
            ImGui.PopStyleColor();
        }
        ImGui.PushTextWrapPos(ImGui.GetCursorPosX() + 420f);
        if (_license.Licensed)
        {
            ImGui.TextUnformatted("BradeZo is licensed on this computer.");
            if (_license.MaskedKey.Length > 0)
                ImGui.TextDisabled("Key: " + _license.MaskedKey + (_license.Tier.Length > 0 ? "   Edition: " + _license.Tier : ""));
            // A total of zero seats is shown as unlimited.
            if (_license.SeatsTotal > 0 || _license.SeatsUsed > 0)
                ImGui.TextDisabled($"Computers: {_license.SeatsUsed} of {(_license.SeatsTotal == 0 ? "unlimited" : _license.SeatsTotal)}");
            if (_license.OfflineUntil is { } until)
                ImGui.TextDisabled("Works offline until " + until.LocalDateTime.ToString("d MMM yyyy"));
        }
        else
        {
            ImGui.TextUnformatted("Until a purchase is validated, meshes, G-code and baked textures cannot be exported and rendered pictures and animations are watermarked. Projects can always be saved.");
            if (_license.Message.Length > 0) ImGui.TextDisabled(_license.Message);
        }
        ImGui.PopTextWrapPos();
        ImGui.Separator();
        ImGui.BeginDisabled(working || _license.State == "NotConfigured");
        if (!_license.Licensed)
        {
            // Focuses the key box when the dialog first appears.
            if (ImGui.IsWindowAppearing()) ImGui.SetKeyboardFocusHere();
            ImGui.SetNextItemWidth(320f);
            // EnterReturnsTrue makes Enter in the box act like the Activate button.
            bool enter = ImGui.InputTextWithHint("##key", "Licence key, e.g. PXNX-XXXX-XXXX-XXXX", ref _licenseKey, 128, ImGuiInputTextFlags.EnterReturnsTrue);
            ImGui.SameLine();
            if (ImGui.Button("Activate") || enter)
            {
                // The key is copied so the request uses the text as typed at this moment.
                string key = _licenseKey;
                Run(() => _session.ActivateLicenseAsync(key));
            }
        }
        // Checking is offered in every state except NotActivated.
        if (_license.State != "NotActivated")
        {
            if (ImGui.Button("Check now")) Run(_session.CheckLicenseAsync);
            if (ImGui.IsItemHovered()) ImGui.SetTooltip("Check the licence with the website now.");
        }
        if (_license.Licensed)
        {
            ImGui.SameLine();
            if (!_confirmDeactivate)
            {
                if (ImGui.Button("Deactivate this computer...")) _confirmDeactivate = true;
            }
            else
            {
                if (ImGui.Button("Yes, deactivate")) { _confirmDeactivate = false; Run(_session.DeactivateLicenseAsync); }
                ImGui.SameLine();
                if (ImGui.Button("Keep it")) _confirmDeactivate = false;
            }
            // The tooltip follows the last drawn item, which is either the deactivate button or
            // Keep it.
            if (ImGui.IsItemHovered()) ImGui.SetTooltip("Frees this computer's seat so the key can be used on another one.");
        }
        ImGui.EndDisabled();
        if (working) ImGui.TextDisabled("Talking to the website...");
        if (_licenseReply.Length > 0)
        {
            ImGui.PushTextWrapPos(ImGui.GetCursorPosX() + 420f);
            ImGui.TextUnformatted(_licenseReply);
            ImGui.PopTextWrapPos();
        }
        ImGui.Separator();
        if (!_license.Licensed && ImGui.Button("Buy a licence...")) TryAction(_session.OpenPurchasePage);
        if (!_license.Licensed) ImGui.SameLine();
        // The reason is cleared on close, so a later plain opening shows none.
        if (ImGui.Button("Close")) { _licenseReason = ""; ImGui.CloseCurrentPopup(); }
        ImGui.EndPopup();
    }
    /// <summary>The picture, laid out like the core watermarks a render, drawn over its area.</summary>
    private void WatermarkPicture(Vector2 min, Vector2 max)
    {
        if (_license.Licensed) return;
        var list = ImGui.GetWindowDrawList();
        list.PushClipRect(min, max, true);
        var size = max - min;
        string pattern = "BRADEZO  ·  UNLICENSED";
        var patternSize = ImGui.CalcTextSize(pattern);
        uint faint = ImGui.GetColorU32(new Vector4(1f, 1f, 1f, 0.35f));
        float lineHeight = patternSize.Y * 3f;
        // Rows fall every three text heights and start one height above the area so its top edge
        // is covered.
        for (float y = min.Y - patternSize.Y; y < max.Y + patternSize.Y; y += lineHeight)
        {
            // Each row starts a full pattern width left of the area, shifted by half a width on
            // odd row indices, and repeats every 1.4 widths.
            float x = min.X - patternSize.X + ((int)((y - min.Y) / lineHeight) % 2) * patternSize.X / 2f;
            while (x < max.X)
            {
                list.AddText(new Vector2(x, y), faint, pattern);
                x += patternSize.X * 1.4f;
            }
        }
        string banner = "UNLICENSED COPY  ·  saved renders carry this mark  ·  File > Licence";
        var bannerSize = ImGui.CalcTextSize(banner);
        // The banner band is two text heights tall around the vertical centre; its text is centred
        // but kept at least 4 px from the left edge when too wide.
        float bannerY = min.Y + size.Y / 2f;
        list.AddRectFilled(new Vector2(min.X, bannerY - bannerSize.Y), new Vector2(max.X, bannerY + bannerSize.Y),
            ImGui.GetColorU32(new Vector4(0.05f, 0.05f, 0.07f, 0.8f)));
        list.AddText(new Vector2(min.X + MathF.Max(4f, (size.X - bannerSize.X) / 2f), bannerY - bannerSize.Y / 2f),
            ImGui.GetColorU32(new Vector4(1f, 1f, 1f, 1f)), banner);
        list.PopClipRect();
    }
    /// <summary>
    /// Starts (or stops) the layer's own measuring tool. Measuring reads points off the meshes,
    /// so it takes over the left mouse button while it is on.
    /// </summary>
    private void SetMeasuring(bool active)
    {
        _measureActive = active;
        _measureCapture = false;
        // Turning the tool off also discards the points already placed.
        if (!active) _measurePoints.Clear();
    }
    /// <summary>Projects a world point to window coordinates. False when it is behind the camera.</summary>
    private bool ProjectWorld(Vector3 world, out Vector2 screen)
    {
        // System.Numerics uses row vectors, so the world point goes through View and then
        // Projection.
        var clip = Vector4.Transform(new Vector4(world, 1f), Viewport.View * Viewport.Projection);
        // A W at or near zero or below means the point is at or behind the eye plane.
        if (clip.W <= 0.00001f) { screen = default; return false; }
        // Maps clip space -1..1 onto the viewport, flipping Y because window Y grows downward:
        // clip (0, 0) lands on the viewport centre.
        screen = Viewport.Origin + new Vector2(clip.X / clip.W * 0.5f + 0.5f,
            0.5f - clip.Y / clip.W * 0.5f) * Viewport.Size;
        // Rejects projections that overflowed to infinity or NaN.
        return float.IsFinite(screen.X) && float.IsFinite(screen.Y);
    }
    /// <summary>A ray from the camera through a window point, in world coordinates.</summary>
    private bool ViewportRay(Vector2 mouse, out Vector3 origin, out Vector3 direction)
    {
        origin = direction = default;
        if (!Matrix4x4.Invert(Viewport.View * Viewport.Projection, out var inverse)) return false;
        var normalized = (mouse - Viewport.Origin) / Viewport.Size;
        // Unprojects the cursor at depths 0 and 1, the near and far planes in Direct3D's depth
        // range.
        var near = Vector4.Transform(new Vector4(normalized.X * 2f - 1f, 1f - normalized.Y * 2f, 0f, 1f), inverse);
        var far = Vector4.Transform(new Vector4(normalized.X * 2f - 1f, 1f - normalized.Y * 2f, 1f, 1f), inverse);
        if (MathF.Abs(near.W) < 1e-12f || MathF.Abs(far.W) < 1e-12f) return false;
        origin = new Vector3(near.X, near.Y, near.Z) / near.W;
        // The direction is left unnormalised, its length being the near-to-far distance;
        // HandleDollyMouse's plane crossing works with that length.
        direction = new Vector3(far.X, far.Y, far.Z) / far.W - origin;
        return direction.LengthSquared() > 1e-12f;
    }
    /// <summary>
    /// Rounds each axis to the nearest multiple of step: step 0.5 takes 1.3 through 2.6 and 3 to
    /// 1.5. MathF.Round sends exact halves to the even neighbour.
    /// </summary>
    private static Vector3 SnapTo(Vector3 point, float step) =>
        new(MathF.Round(point.X / step) * step, MathF.Round(point.Y / step) * step, MathF.Round(point.Z / step) * step);
    /// <summary>
    /// Where the pointer measures: on the closest visible mesh, snapped to the workbench grid
    /// while snapping is on; off the meshes, a point on the floor plane, snapped to the grid.
    /// </summary>
    private bool MeasuredPoint(Vector2 mouse, bool snap, out Vector3 point)
    {
        point = default;
        if (!ViewportRay(mouse, out var origin, out var direction)) return false;
        float step = Viewport.GridStep;
        // A mesh hit wins over the floor and is snapped only when asked.
        var hit = _session.TraceSurface(origin, direction);
        if (hit.Hit)
        {
            point = snap ? SnapTo(hit.Point, step) : hit.Point;
            return true;
        }
        // A ray parallel to the floor never meets it.
        if (MathF.Abs(direction.Y) < 1e-9f) return false;
        // Distance along the ray to the plane Y = 0; a result at or behind the origin means the
        // floor is behind the camera.
        float distance = -origin.Y / direction.Y;
        if (distance <= 0f) return false;
        // Floor points are always snapped, and Y is set to exactly 0 afterwards.
        point = SnapTo(origin + direction * distance, step);
        point.Y = 0f;
        return true;
    }
    /// <summary>
    /// Adds a measuring point on a left click over the viewport. Ctrl snaps it to the grid;
    /// after three, the next click starts a new measurement. Returns true when the click was
    /// taken, so it does not also select or grab a mesh behind it. The toolbar's own clicks
    /// pass, and the gesture is taken only from a press that started over the viewport.
    /// </summary>
    private bool HandleMeasureMouse(Vector2 mouse, int button, bool down)
    {
        // The release of a press this tool took is swallowed too, so it never reaches the
        // viewport.
        if (_measureCapture && button == 0 && !down)
        {
            _measureCapture = false;
            return true;
        }
        if (!_measureActive || button != 0 || !down || _gizmoUsing || _navigationButton >= 0
            || !Viewport.Contains(mouse) || ImGui.IsAnyItemActive()
            || ImGui.IsPopupOpen("", ImGuiPopupFlags.AnyPopup))
            return false;
        // The toolbar strip belongs to the tool: a click landing on it goes through.
        if (mouse.X >= _measureToolbarOrigin.X && mouse.X <= _measureToolbarOrigin.X + _measureToolbarSize.X
            && mouse.Y >= _measureToolbarOrigin.Y && mouse.Y <= _measureToolbarOrigin.Y + _measureToolbarSize.Y)
            return false;
        // Taking the click over this way, the capture also keeps its release from the viewport.
        _pickCandidate = false;
        _measureCapture = true;
        try
        {
            if (MeasuredPoint(mouse, _controlHeld, out var point))
            {
                // A fourth click discards the three earlier points and starts a new measurement.
                if (_measurePoints.Count >= 3) _measurePoints.Clear();
                _measurePoints.Add(point);
            }
        }
        catch (Exception error) { _session.ReportError(error.Message); }
        return true;
    }
    /// <summary>
    /// Shows scene units and millimetres through UnitScale: 2.5 units at a scale of 10 read "2.5 u
    /// =  25 mm".
    /// </summary>
    private string Length(float units) => $"{units:0.####} u  =  {units * Viewport.UnitScale:0.###} mm";
}
