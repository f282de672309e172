/*
 * Feeds keyboard and character input into this layer's own ImGui context and turns key presses
 * into editor shortcuts. It also resets transient interaction state on cancel and tears the layer
 * down on dispose. Most of its code runs the modal editor for the custom 2D outlines that become
 * extruded, revolved or swept shapes. Key, Character and Cancel switch the current ImGui context
 * to _gui and restore the previous one in a finally block, so a host running other contexts keeps
 * its own. OpenProfile loads the _profile* and _sweep* fields, ProfilePopup edits them every
 * frame, and ProfileParameters packs them into the flat float array the session samples and builds
 * from.
 */
using System.Numerics;
using System.Runtime.InteropServices;
using Hexa.NET.ImGui;
using Hexa.NET.ImGuizmo;

namespace BradeZo.UiInterop;

public sealed partial class ImGuiPrototypeLayer : IDisposable
{
    /// <summary>
    /// Takes virtual-key codes in the Windows numbering, including the numpad range 96–105 and the
    /// punctuation codes 186–222. Key-up events still reach ImGui, but shortcuts only fire on
    /// key-down. Each shortcut block has its own guard, so one press can match more than one block
    /// unless an earlier handler returns.
    /// </summary>
    public void Key(int virtualKey, bool down, bool control, bool shift, bool alt)
    {
        var previous = ImGui.GetCurrentContext(); ImGui.SetCurrentContext(_gui);
        try
        {
        var io = ImGui.GetIO();
        // Modifier states are sent before the key itself, so ImGui already sees Ctrl, Shift or Alt
        // when the key event arrives.
        io.AddKeyEvent(ImGuiKey.ImGuiModCtrl, control); io.AddKeyEvent(ImGuiKey.ImGuiModShift, shift); io.AddKeyEvent(ImGuiKey.ImGuiModAlt, alt);
        // Updated on releases as well as presses, so it follows the current Ctrl state.
        _controlHeld = control;
        // Letters and digits map by offset from the first enum member; for example code 67 gives
        // ImGuiKey.A + 2, which is C, and 99 gives Keypad3. Any code without a mapping becomes
        // None and is not forwarded.
        var key = virtualKey switch
        {
            >= 65 and <= 90 => (ImGuiKey)((int)ImGuiKey.A + virtualKey - 65),
            >= 48 and <= 57 => (ImGuiKey)((int)ImGuiKey._0 + virtualKey - 48),
            9 => ImGuiKey.Tab,
            13 => ImGuiKey.Enter,
            27 => ImGuiKey.Escape,
            8 => ImGuiKey.Backspace,
            32 => ImGuiKey.Space,
            37 => ImGuiKey.LeftArrow,
            38 => ImGuiKey.UpArrow,
            39 => ImGuiKey.RightArrow,
            40 => ImGuiKey.DownArrow,
            46 => ImGuiKey.Delete,
            36 => ImGuiKey.Home,
            35 => ImGuiKey.End,
            33 => ImGuiKey.PageUp,
            34 => ImGuiKey.PageDown,
            45 => ImGuiKey.Insert,
            >= 96 and <= 105 => (ImGuiKey)((int)ImGuiKey.Keypad0 + virtualKey - 96),
            106 => ImGuiKey.KeypadMultiply,
            107 => ImGuiKey.KeypadAdd,
            109 => ImGuiKey.KeypadSubtract,
            110 => ImGuiKey.KeypadDecimal,
            111 => ImGuiKey.KeypadDivide,
            186 => ImGuiKey.Semicolon,
            187 => ImGuiKey.Equal,
            188 => ImGuiKey.Comma,
            189 => ImGuiKey.Minus,
            190 => ImGuiKey.Period,
            191 => ImGuiKey.Slash,
            192 => ImGuiKey.GraveAccent,
            219 => ImGuiKey.LeftBracket,
            220 => ImGuiKey.Backslash,
            221 => ImGuiKey.RightBracket,
            222 => ImGuiKey.Apostrophe,
            _ => ImGuiKey.None
        };
        if (key != ImGuiKey.None) io.AddKeyEvent(key, down);
        // Escape cancels before any focus or text-input filter, so it clears an interaction even
        // while a text field has focus.
        if (down && virtualKey == 27) Cancel();
        // The radial handler can consume the key; none of the shortcuts below then run.
        if (HandleRadialKey(virtualKey, down, shift)) return;
        // Plain-key shortcuts apply only with the mouse over the viewport and nothing else taking
        // input: no text entry, no gizmo drag, no active widget and no open popup.
        var actionable = down && !control && !alt && !io.WantTextInput && Viewport.Contains(_lastMouse) && !_gizmoUsing && !ImGui.IsAnyItemActive() && !ImGui.IsPopupOpen("", ImGuiPopupFlags.AnyPopup);
        if (actionable && !shift)
        {
            if (virtualKey == 81) OpenRadial(_lastMouse);
            if (virtualKey == 77) SetMeasuring(!_measureActive);
            // The snap toggle writes the workspace at once, so the setting is persisted without
            // waiting for disposal.
            if (virtualKey == 83) { Viewport.Snap = !Viewport.Snap; SaveWorkspace(false); }
            // Receives every actionable key without Shift, so the timeline handler does its own
            // filtering by key code.
            HandleTimelineKey(virtualKey);
            if (virtualKey == 87) _operation = ImGuizmoOperation.Translate;
            if (virtualKey == 69) _operation = ImGuizmoOperation.Rotate;
            if (virtualKey == 82) _operation = ImGuizmoOperation.Scale;
        }
        // F sits outside the Shift-free block so that Shift+F reaches FrameView with shift set.
        if (actionable && virtualKey == 70) TryAction(() => FrameView(shift));
        // Sweep keys skip the viewport, gizmo and active-item checks. When one is handled the
        // method returns, which also stops the Delete shortcut below for that key.
        if (down && !control && !alt && !io.WantTextInput && !ImGui.IsPopupOpen("", ImGuiPopupFlags.AnyPopup) && HandleSweepKey(virtualKey)) return;
        // Ctrl shortcuts do not check for open popups, only for an active widget, so they work
        // with a modal open. Shift turns Ctrl+Z into redo and Ctrl+S into save_as.
        if (down && control && !alt && !io.WantTextInput && !ImGui.IsAnyItemActive())
        {
            if (virtualKey == 90) TryAction(() => _session.Command(shift ? "redo" : "undo"));
            if (!shift && virtualKey == 89) TryAction(() => _session.Command("redo"));
            if (virtualKey == 83) TryAction(() => _session.Command(shift ? "save_as" : "save"));
            if (!shift && virtualKey == 78) TryAction(() => _session.Command("new"));
            if (!shift && virtualKey == 79) TryAction(() => _session.Command("open"));
            if (!shift && virtualKey == 67) TryAction(() => _session.Command("copy"));
            if (!shift && virtualKey == 86) TryAction(() => _session.Command("paste"));
        }
        if (down && !control && !alt && virtualKey == 46 && !io.WantTextInput && !ImGui.IsAnyItemActive() && !ImGui.IsPopupOpen("", ImGuiPopupFlags.AnyPopup)) TryAction(() => _session.Command("delete"));
        }
        finally { ImGui.SetCurrentContext(previous); }
    }

    /// <summary>
    /// Passes one UTF-16 code unit per call; ImGui joins the two halves of a surrogate pair itself.
    /// </summary>
    public void Character(ushort character)
    {
        var previous = ImGui.GetCurrentContext(); ImGui.SetCurrentContext(_gui);
        try { ImGui.GetIO().AddInputCharacterUTF16(character); }
        finally { ImGui.SetCurrentContext(previous); }
    }

    /// <summary>
    /// Drops every pending open request, drag handle, radial-menu flag, capture mode and stored
    /// scene snapshot, then lets the session discard its uncommitted edit.
    /// </summary>
    public void Cancel()
    {
        _renameNode = Guid.Empty;
        _openRename = _openExport = _openSlicer = _pickCandidate = _sweepPointCapture = false;
        _boundsHandle = _dollyDrag = -1;
        _radialOpen = _radialEditing = _radialClick = _radialBack = false;
        _measureCapture = false;
        _pickScene = _lastFrameScene = _dragScene = null;
        _dragSourceId = Guid.Empty;
        _navigationButton = -1;
        _session.CancelEdit();
        _gizmoUsing = false;
        _canceled = true;
        var previous = ImGui.GetCurrentContext();
        ImGui.SetCurrentContext(_gui);
        // ImGuizmo keeps its own pointer to the ImGui context, so it is pointed at _gui before
        // being disabled.
        ImGuizmo.SetImGuiContext(_gui);
        try
        {
            // Clearing the active ID and sending button-up events for all five mouse buttons ends
            // any widget drag that was in progress.
            ImGuiP.ClearActiveID();
            for (var button = 0; button < 5; button++)
                ImGui.GetIO().AddMouseButtonEvent(button, false);
            ImGuizmo.Enable(false);
        }
        finally { ImGui.SetCurrentContext(previous); }
    }

    /// <summary>
    /// Repeated calls return early. The workspace is saved and Cancel runs while the renderer and
    /// ImGui context still exist, because Cancel uses that context; the context is destroyed last.
    /// </summary>
    public void Dispose()
    {
        if (_disposed) return;
        SaveWorkspace(false);
        Cancel();
        DisposeBake();
        _disposed = true;
        _renderer.Dispose();
        ImGui.DestroyContext(_gui);
    }

    /// <summary>
    /// Width is fixed at 420 pixels and height follows the display: 1080 px gives 600, clamped to
    /// 320; 720 px gives 240; 500 px gives 20, raised to 100.
    /// </summary>
    static Vector2 ProfileCanvasSize() =>
        new(420, Math.Clamp(ImGui.GetIO().DisplaySize.Y - 480f, 100f, 320f));
    /// <summary>
    /// Section 0 edits the main outline, -1 the sweep's inner hollow and values above 0 a loft
    /// section at that path point; a frame without a sweep forces 0. A null frame starts an empty
    /// outline with a default two-point path along Z.
    /// </summary>
    void OpenProfile(Guid parent, EditorFrame? frame, int section = 0)
    {
        _profileSection = frame?.Sweep is null ? 0 : section;
        _profileGuide = [];
        // Pending edits are committed first, and the scene identity is recorded so that Apply can
        // refuse to write into a document that changed meanwhile.
        _session.CommitEdit();
        _profileScene = _session.Read("").SceneIdentity;
        _profileParent = parent;
        _profileReplace = frame?.SelectionId ?? Guid.Empty;
        _profilePoints.Clear();
        _profileError = "";
        _profileDrag = -1;
        _profileRevolve = frame?.CustomRevolved ?? false;
        _profileSmooth = false;
        _profileSweep = frame?.Sweep is not null;
        _sweepPoints.Clear();
        _sweepPoints.Add(new(0, 0, -2)); _sweepPoints.Add(new(0, 0, 2));
        _sweepStrength = .75f; _sweepScale = 1f; _sweepPointScales = [];
        _sweepSections = []; _sweepInner = []; _sweepTwists = [];
        if (frame?.Sweep is EditorSweep sweep)
        {
            _sweepPoints.Clear(); _sweepPoints.AddRange(sweep.Path);
            _sweepStrength = sweep.Strength; _sweepScale = sweep.Scale;
            _sweepPointScales = (float[])sweep.PointScales.Clone();
            _sweepSections = sweep.Sections; _sweepInner = sweep.Inner; _sweepTwists = sweep.Twists;
        }
        if (frame != null)
        {
            // A loft section uses its stored outline only when one exists; otherwise editing
            // starts from the main outline.
            var profile = _profileSection > 0 && _profileSection < _sweepSections.Length && _sweepSections[_profileSection].Length > 0 ? _sweepSections[_profileSection] : frame.CustomProfile;
            if (_profileSection == -1 && frame.Sweep is { } swept)
            {
                // The sampled outer outline becomes the grey guide, so the inner profile can be
                // drawn inside it.
                _profileGuide = _session.SampleCustomProfile(frame.CustomProfile, false);
                if (swept.Inner.Length > 0)
                    profile = swept.Inner;
                else
                {
                    profile = (float[])frame.CustomProfile.Clone();
                    // An odd-length profile has no strength pair, so pointCount counts the point pairs
                    // before the trailing value. Only those coordinates shrink to 70%; the
                    // trailing values keep their values.
                    var pointCount = profile.Length / 2 - (profile.Length % 2 == 0 ? 1 : 0);
                    for (var index = 0; index < 2 * pointCount; index++) profile[index] *= .7f;
                }
            }
            // Profile layout is X,Y pairs, then a strength value only when smoothing is on, then
            // one trailing value, so an even length means smooth. Three smooth points give 8
            // floats: six coordinates, strength at index 6 and the trailing value at 7.
            _profileSmooth = profile.Length % 2 == 0;
            if (_profileSmooth) _profileStrength = profile[^2];
            var count = profile.Length / 2 - (_profileSmooth ? 1 : 0);
            for (var index = 0; index < count; index++)
                _profilePoints.Add(new(profile[2 * index], profile[2 * index + 1]));
            if (_profileRevolve) _profileOffset = profile[^1];
            else _profileDepth = profile[^1] * 2;
            // The sampled curve, not the control points, sets the canvas span, since smoothing can
            // bulge past the points.
            var drawn = _session.SampleCustomProfile(profile, _profileRevolve);
            float half = 0f, high = 0f;
            for (var index = 0; index < drawn.Length / 2; index++)
            {
                half = Math.Max(half, Math.Abs(drawn[2 * index]));
                high = Math.Max(high, Math.Abs(drawn[2 * index + 1]));
            }
            var canvas = ProfileCanvasSize();
            // The 2.4 factor leaves margin, and height is scaled by the canvas aspect so a tall
            // shape still fits. With half 1, high 2 and a 420×240 canvas, 2 × 420 / 240 = 3.5
            // wins, giving a span of 8.4 units; spans never go below 6.
            _profileSpan = Math.Max(6f, Math.Max(half, high * canvas.X / canvas.Y) * 2.4f);
            // Reopening an edited shape keeps the size it is drawn at instead of
            // resetting a big Sweep or a tiny extruded outline to the default.
            if (half > 0f || high > 0f) _profileTemplateSize = Math.Max(half, high);
        }
        _openProfile = true;
    }

    /// <summary>
    /// Builds the array in the same layout OpenProfile reads. For three unsmoothed extruded points
    /// at depth 2, the result has 7 floats and ends in 1; a sweep always ends in 1, a revolve in
    /// the axis offset.
    /// </summary>
    float[] ProfileParameters()
    {
        var profile = new float[_profilePoints.Count * 2 + (_profileSmooth ? 2 : 1)];
        for (var index = 0; index < _profilePoints.Count; index++)
        {
            profile[2 * index] = _profilePoints[index].X;
            profile[2 * index + 1] = _profilePoints[index].Y;
        }
        if (_profileSmooth) profile[^2] = _profileStrength;
        profile[^1] = _profileSweep ? 1 : _profileRevolve ? _profileOffset : _profileDepth * .5f;
        return profile;
    }

    /// <summary>
    /// Runs every frame; the open flag set by OpenProfile opens the modal once and is then cleared,
    /// and nothing below runs while the modal is closed.
    /// </summary>
    void ProfilePopup()
    {
        if (_openProfile) { ImGui.OpenPopup("Custom SDF shape"); _openProfile = false; }
        if (!ImGui.BeginPopupModal("Custom SDF shape", ImGuiWindowFlags.AlwaysAutoResize)) return;
        ImGui.TextUnformatted("Click points or enable Sketch and drag. Drag a point to move it.");
        ImGui.TextUnformatted("The cross-section closes automatically. Keep it free of crossings.");
        ImGui.SetNextItemWidth(180f);
        if (ImGui.BeginCombo("##template", "Start from a template"))
        {
            foreach (var heading in ProfileTemplates.Groups)
            {
                ImGui.SeparatorText(heading);
                foreach (var template in ProfileTemplates.All)
                    if (template.Group == heading && ImGui.Selectable(template.Name))
                    {
                        // Templates replace all points and are laid in at the template size; the
                        // canvas span is only widened, never shrunk, so the new outline stays in
                        // view.
                        _profilePoints.Clear(); _profilePoints.AddRange(template.At(_profileTemplateSize));
                        _profileSmooth = template.Smooth;
                        if (template.Smooth) _profileStrength = template.Strength;
                        _profileError = ""; _profileDrag = -1; _profileSpan = Math.Max(_profileSpan, _profileTemplateSize * 2.4f);
                    }
            }
            ImGui.EndCombo();
        }
        ImGui.SameLine(); ImGui.SetNextItemWidth(120f);
        ImGui.DragFloat("Template size", ref _profileTemplateSize, .01f, .001f, 100000f, "%.3f");
        // Non-finite input from the drag field resets the size to 0.5; anything else is clamped to
        // the slider's range.
        _profileTemplateSize = float.IsFinite(_profileTemplateSize) ? Math.Clamp(_profileTemplateSize, .001f, 100000f) : .5f;
        if (ImGui.IsItemHovered()) ImGui.SetTooltip("The half-width a template is laid in at, in scene units. It starts as the size of the outline being edited, so a loft section keeps the size of the shape.");
        ImGui.BeginDisabled(_profileSweep);
        ImGui.Checkbox("Revolve around Y", ref _profileRevolve); ImGui.SameLine();
        ImGui.EndDisabled();
        ImGui.Checkbox("Sketch", ref _profileSketch);
        // Sweep mode can only be switched on the main outline; inner and loft sections inherit it.
        // Turning it on also forces revolve off on the next line.
        ImGui.BeginDisabled(_profileSection != 0);
        ImGui.Checkbox("Sweep along 3D path", ref _profileSweep);
        if (_profileSweep)
        {
            _profileRevolve = false;
            ImGui.TextDisabled("Edit the path with control-point gizmos in the viewport.");
            ImGui.SetNextItemWidth(180f); ImGui.DragFloat("Cross-section scale", ref _sweepScale, .01f, .0001f, 1000000f);
            _sweepScale = float.IsFinite(_sweepScale) ? Math.Clamp(_sweepScale, .0001f, 1000000f) : 1f;
        }
        ImGui.EndDisabled();
        ImGui.Checkbox("Smooth curves", ref _profileSmooth);
        if (_profileSmooth) { ImGui.SameLine(); ImGui.SetNextItemWidth(160f); ImGui.SliderFloat("Curve strength", ref _profileStrength, 0f, 1f); _profileStrength = float.IsFinite(_profileStrength) ? Math.Clamp(_profileStrength, 0f, 1f) : .75f; }
        ImGui.SetNextItemWidth(180f);
        if (_profileSection == -1)
            ImGui.TextDisabled("Inner profile: the sweep is hollow inside it. Keep it inside the outer profile (grey).");
        else if (_profileSection > 0)
            ImGui.TextDisabled($"Loft section at path point {_profileSection + 1}: the shape changes into it along the path.");
        else if (_profileSweep)
            ImGui.TextDisabled("The cross-section is carried along the 3D path.");
        else if (_profileRevolve)
        {
            ImGui.DragFloat("Axis offset", ref _profileOffset, .02f, 0f, 1000000f);
        }
        else
        {
            ImGui.DragFloat("Extrusion depth", ref _profileDepth, .02f, .0002f, 1000000f);
        }
        ImGui.SetNextItemWidth(180f);
        ImGui.DragFloat("Canvas width / units", ref _profileSpan, .1f, .1f, 1000000f);
        _profileSpan = float.IsFinite(_profileSpan) ? Math.Clamp(_profileSpan, .1f, 1000000f) : 6f;
        var origin = ImGui.GetCursorScreenPos();
        var size = ProfileCanvasSize();
        var center = origin + size * 0.5f;
        // Scale is pixels per scene unit, and Screen flips Y so positive Y points up. With span 6
        // on a 420-pixel canvas, scale is 70 and the point (1, 1) lands 70 pixels right of and 70
        // above the center.
        var scale = size.X / _profileSpan;
        Vector2 Screen(Vector2 point) => center + new Vector2(point.X, -point.Y) * scale;
        ImGui.InvisibleButton("Outline canvas", size);
        var hovered = ImGui.IsItemHovered();
        var active = ImGui.IsItemActive();
        var mouse = ImGui.GetIO().MousePos;
        // Inverts Screen for the mouse, giving the cursor position in outline units.
        var model = (mouse - center) / scale; model.Y = -model.Y;
        // A click within 8 pixels of a point grabs it; otherwise a new point is added, up to 32.
        // Outside sketch mode the new point is grabbed at once, so click-and-drag places it.
        if (hovered && ImGui.IsMouseClicked(ImGuiMouseButton.Left))
        {
            _profileError = "";
            _profileDrag = -1;
            for (var index = 0; index < _profilePoints.Count; index++)
                if (Vector2.Distance(Screen(_profilePoints[index]), mouse) < 8f) { _profileDrag = index; break; }
            if (_profileDrag < 0 && _profilePoints.Count < 32)
            {
                _profilePoints.Add(model);
                if (!_profileSketch) _profileDrag = _profilePoints.Count - 1;
            }
        }
        if (active && ImGui.IsMouseDown(ImGuiMouseButton.Left))
        {
            // In sketch mode a held drag on empty space lays a point each time the cursor is at
            // least 14 pixels from the last one.
            if (_profileDrag >= 0)
                _profilePoints[_profileDrag] = model;
            else if (_profileSketch && hovered && _profilePoints.Count > 0 && _profilePoints.Count < 32 && Vector2.Distance(Screen(_profilePoints[^1]), mouse) >= 14f)
                _profilePoints.Add(model);
        }
        // Releasing the button anywhere, even off the canvas, ends the drag.
        if (!ImGui.IsMouseDown(ImGuiMouseButton.Left)) _profileDrag = -1;
        var drawList = ImGui.GetWindowDrawList();
        drawList.PushClipRect(origin, origin + size, true);
        drawList.AddRectFilled(origin, origin + size, 0xff24201cu);
        for (var step = 1; step < 12; step++)
        {
            var x = origin.X + size.X * step / 12f; var y = origin.Y + size.Y * step / 12f;
            drawList.AddLine(new(x, origin.Y), new(x, origin.Y + size.Y), 0xff38332eu);
            drawList.AddLine(new(origin.X, y), new(origin.X + size.X, y), 0xff38332eu);
        }
        drawList.AddLine(new(origin.X, center.Y), new(origin.X + size.X, center.Y), 0xff777777u);
        // In revolve mode the axis sits at X = -offset in outline units; otherwise it is the
        // vertical center line.
        var axis = center.X - (_profileRevolve ? _profileOffset * scale : 0f);
        drawList.AddLine(new(axis, origin.Y), new(axis, origin.Y + size.Y), 0xff55bbddu, 2f);
        // The guide is drawn as a closed loop, with the modulo joining the last vertex back to the
        // first.
        for (int i = 0, segments = _profileGuide.Length / 2; i < segments; i++)
        {
            var next = (i + 1) % segments;
            drawList.AddLine(Screen(new(_profileGuide[2 * i], _profileGuide[2 * i + 1])), Screen(new(_profileGuide[2 * next], _profileGuide[2 * next + 1])), 0xff8a8a8au, 1.5f);
        }

        // With three or more points the preview is the sampled curve. With fewer, the raw array is
        // used, whose first entries are the point coordinates, joined as a polygon.
        var shape = _profilePoints.Count >= 3 ? _session.SampleCustomProfile(ProfileParameters(), _profileRevolve) : ProfileParameters();
        var preview = _profilePoints.Count >= 3 ? shape.Length / 2 : _profilePoints.Count;
        for (var index = 0; index < preview; index++)
        {
            var next = (index + 1) % preview;
            // A single point would join to itself, so no line is drawn for it; two points draw the
            // same segment both ways.
            if (preview > 1) drawList.AddLine(Screen(new(shape[2 * index], shape[2 * index + 1])), Screen(new(shape[2 * next], shape[2 * next + 1])), 0xffffbb66u, 2f);
        }
        for (var index = 0; index < _profilePoints.Count; index++)
        {
            var point = Screen(_profilePoints[index]);
            drawList.AddCircleFilled(point, 4f, 0xffeeeeeeu);
        }
        drawList.PopClipRect();
        ImGui.TextUnformatted($"{_profilePoints.Count}/32 points | XY outline in scene units");
        if (ImGui.Button("Remove last") && _profilePoints.Count > 0) _profilePoints.RemoveAt(_profilePoints.Count - 1);
        ImGui.SameLine(); if (ImGui.Button("Clear")) _profilePoints.Clear();
        if (_profileError.Length > 0) ImGui.TextWrapped(_profileError);
        // Applying needs at least three outline points, and in sweep mode a path of at least two
        // points.
        ImGui.BeginDisabled(_profilePoints.Count < 3 || (_profileSweep && _sweepPoints.Count < 2));
        if (ImGui.Button(_profileReplace == Guid.Empty ? "Create shape" : "Apply outline"))
        {
            try
            {
                // Any exception, including this scene check, is shown in the popup, which then
                // stays open so the outline is not lost.
                if (_session.Read("").SceneIdentity != _profileScene)
                    throw new InvalidOperationException("The document changed. Reopen the builder.");
                var profile = ProfileParameters();
                // The target is chosen by section and mode: inner hollow, loft section, whole
                // sweep, or a plain extruded or revolved shape.
                if (_profileSection == -1)
                    _session.SetSweepInner(profile);
                else if (_profileSection > 0)
                    _session.SetSweepSection(_profileSection, profile);
                else if (_profileSweep)
                    _session.BuildSweep(new(profile, _sweepPoints.ToArray(), _sweepStrength, _sweepScale) { PointScales = _sweepPointScales, Sections = _sweepSections, Inner = _sweepInner, Twists = _sweepTwists }, _profileParent, _profileReplace);
                else
                    _session.BuildCustomProfile(profile, _profileRevolve, _profileParent, _profileReplace);
                ImGui.CloseCurrentPopup();
            }
            catch (Exception error) { _profileError = error.Message; }
        }
        ImGui.EndDisabled(); ImGui.SameLine();
        if (ImGui.Button("Cancel")) ImGui.CloseCurrentPopup();
        ImGui.EndPopup();
    }
    public bool DollyDragging => _dollyDrag >= 0;

    /// <summary>
    /// Place is measured in point indices, so place k returns points[k] and 1.5 lies between
    /// points[1] and points[2]. Knots are spaced by the square root of the distance, which is the
    /// centripetal form of Catmull-Rom, and the Gap floor of 1e-4 keeps the divisions finite when
    /// neighbouring points coincide.
    /// </summary>
    public static Vector3 DollyCurve(Vector3[] points, float place)
    {
        static float Gap(Vector3 a, Vector3 b) => MathF.Max(MathF.Sqrt(Vector3.Distance(a, b)), 1e-4f);
        if (points.Length == 0) return Vector3.Zero;
        if (points.Length == 1) return points[0];
        place = Math.Clamp(place, 0, points.Length - 1);
        // Capping the segment at Length - 2 lets the last point be reached: with three points,
        // place 2 gives segment 1 with unit 1, which returns points[2].
        var segment = Math.Min((int)MathF.Floor(place), points.Length - 2);
        var unit = place - segment;
        var p1 = points[segment];
        var p2 = points[segment + 1];
        // Missing neighbours at the ends are mirrored, for example p0 = 2·p1 − p2, so the curve
        // still passes through the first and last points.
        var p0 = segment > 0 ? points[segment - 1] : 2f * p1 - p2;
        var p3 = segment + 2 < points.Length ? points[segment + 2] : 2f * p2 - p1;
        const float knot0 = 0f;
        var knot1 = knot0 + Gap(p0, p1);
        var knot2 = knot1 + Gap(p1, p2);
        var knot3 = knot2 + Gap(p2, p3);
        // Maps unit into the span between knot1 and knot2, so unit 0 yields p1 and unit 1 yields
        // p2.
        var t = knot1 + unit * (knot2 - knot1);
        // Three rounds of linear interpolation between knot-weighted points, narrowing from four
        // points to one, evaluate the curve at t.
        Vector3 A1 = ((knot1 - t) * p0 + (t - knot0) * p1) / (knot1 - knot0);
        Vector3 A2 = ((knot2 - t) * p1 + (t - knot1) * p2) / (knot2 - knot1);
        Vector3 A3 = ((knot3 - t) * p2 + (t - knot2) * p3) / (knot3 - knot2);
        Vector3 B1 = ((knot2 - t) * A1 + (t - knot0) * A2) / (knot2 - knot0);
        Vector3 B2 = ((knot3 - t) * A2 + (t - knot1) * A3) / (knot3 - knot1);
        return ((knot2 - t) * B1 + (t - knot1) * B2) / (knot2 - knot1);
    }

}
