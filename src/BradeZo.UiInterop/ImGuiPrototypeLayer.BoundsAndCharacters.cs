/*
 * Draws and drives two viewport overlays on top of the editor session: a rectangle showing the
 * ground-bake area, and a draggable object box whose face and corner handles resize the selected
 * node. DrawBounds caches the local box for the drawn selection and revision. HandleBoundsMouse
 * hit-tests that cached box, snapshots the start state at mouse-down, and on every move rebuilds
 * the world matrix through BoundsFactor and BoundsResize. It commits on mouse-up. The rest manages
 * a character draft: it loads and edits the draft, re-inspects it after each change, and keeps at
 * most one background preview render in flight while advancing clip playback time.
 */
using System.Numerics;
using Hexa.NET.ImGui;
using Hexa.NET.ImGuizmo;
using Vortice.Direct3D11;
using Vortice.DXGI;
using Vortice.Mathematics;

namespace BradeZo.UiInterop;

public sealed partial class ImGuiPrototypeLayer : IDisposable
{
    /// <summary>
    /// The guide is drawn only while everything it was computed for still holds: bake window open,
    /// not playing, same scene, revision, time, view, projection and settings. The selection must
    /// also match unless the whole scene is baked, since &amp;&amp; binds tighter than ||. Any
    /// mismatch hides it.
    /// </summary>
    private void DrawBakeGuide(EditorFrame document)
    {
        if (
            !_bakeOpen
            || _bakeGuide is not { } guide
            || _bakeGuideSettings is not { } shown
            || document.Playing
            || document.SceneIdentity != _bakeGuideScene
            || document.Revision != _bakeGuideRevision
            || document.Time != _bakeGuideTime
            || !shown.EntireScene && document.SelectionId != _bakeGuideSelection
            || Viewport.View != _bakeGuideView
            || Viewport.Projection != _bakeGuideProjection
            || shown.Axis != _bakeSettings.Axis
            || shown.EntireScene != _bakeSettings.EntireScene
            || shown.Width != _bakeSettings.Width
            || shown.Height != _bakeSettings.Height
            || shown.Margin != _bakeSettings.Margin
        )
        {
            return;
        }

        Vector2 center = Viewport.Origin + Viewport.Size * 0.5f;
        // Size.Y / (2 * halfHeight) is pixels per world unit, and the extra factor of 2 halves the
        // full WorldSize. For example, an 800 px viewport with half-height 10 gives 40 px per
        // unit, so a WorldSize of 4 yields a half of 80 px.
        Vector2 half =
            guide.WorldSize * (Viewport.Size.Y / (4 * Viewport.OrthographicHalfHeight));

        ImDrawListPtr draw = ImGui.GetBackgroundDrawList();
        draw.AddRect(center - half, center + half, 0xffe9cf55);
        draw.AddText(center - half + new Vector2(5), 0xffe9cf55, $"Bake {shown.Width} x {shown.Height}");
    }

    private void DisposeBake()
    {
        // The null-conditional calls and the reset to null let this run more than once without
        // effect.
        _bakeCancellation?.Cancel();
        _bakeCancellation?.Dispose();
        _bakeCancellation = null;
    }

    public bool BoundsDragging => _boundsHandle >= 0;

    /// <summary>World point of object-box handle <paramref name="handle" />.</summary>
    public static Vector3 BoundsHandlePoint(EditorBounds box, int handle)
    {
        // Handles 0 to 5 are face centres: axis is handle / 2, and an odd handle takes the maximum
        // side. Handles from 6 on are corners whose bits 1, 2 and 4 choose the maximum on X, Y and
        // Z. For example, handle 3 is the middle with Y set to hi.Y, and handle 11 (corner 5) is
        // (hi.X, lo.Y, hi.Z).
        Vector3 lo = box.Minimum, hi = box.Maximum;
        Vector3 middle = (lo + hi) * 0.5f;
        if (handle < 6)
        {
            int axis = handle / 2;
            bool max = handle % 2 == 1;
            Vector3 point = middle;
            if (axis == 0)
            {
                point.X = max ? hi.X : lo.X;
            }
            else if (axis == 1)
            {
                point.Y = max ? hi.Y : lo.Y;
            }
            else
            {
                point.Z = max ? hi.Z : lo.Z;
            }

            return point;
        }

        int corner = handle - 6;
        return new Vector3(
            (corner & 1) != 0 ? hi.X : lo.X,
            (corner & 2) != 0 ? hi.Y : lo.Y,
            (corner & 4) != 0 ? hi.Z : lo.Z
        );
    }

    /// <summary>
    /// The node's world matrix after scaling the box by <paramref name="factor" /> through
    /// <paramref name="handle" />. Scale is about the middle, or about the point opposite
    /// the handle when <paramref name="aboutMiddle" /> is false.
    /// </summary>
    public static Matrix4x4 BoundsResize(
        EditorBounds box,
        Matrix4x4 world,
        int handle,
        float factor,
        bool aboutMiddle
    )
    {
        // A non-finite factor becomes 1 (no change), and the range matches the clamp in
        // BoundsFactor, so the box can never collapse to zero.
        factor = Math.Clamp(float.IsFinite(factor) ? factor : 1, 0.01f, 10000f);
        Vector3 point = BoundsHandlePoint(box, handle);
        Vector3 middle = (box.Minimum + box.Maximum) * 0.5f;
        // 2 * middle - point reflects the handle through the middle, giving the opposite face
        // centre or opposite corner.
        Vector3 fixedPoint = aboutMiddle ? middle : 2 * middle - point;
        Vector3 scale = Vector3.One;
        if (handle < 6)
        {
            int axis = handle / 2;
            if (axis == 0)
            {
                scale.X = factor;
            }
            else if (axis == 1)
            {
                scale.Y = factor;
            }
            else
            {
                scale.Z = factor;
            }
        }
        else
        {
            // Corner handles scale uniformly; face handles scale only their own axis.
            scale = new Vector3(factor);
        }

        // Scale about fixedPoint, then carry the result through the node's own transform.
        return Matrix4x4.CreateScale(scale)
            * Matrix4x4.CreateTranslation(fixedPoint * (Vector3.One - scale))
            * world;
    }

    private static bool BoundsProject(
        Vector3 local,
        Matrix4x4 world,
        Matrix4x4 viewProjection,
        Vector2 origin,
        Vector2 size,
        out Vector2 screen
    )
    {
        // The local point goes through the node's world matrix and then view-projection into clip
        // space.
        Vector4 clip = Vector4.Transform(new Vector4(Vector3.Transform(local, world), 1), viewProjection);
        // W at or near zero means the point is at or behind the camera plane, where dividing by W
        // would flip or explode the result.
        if (clip.W <= 0.00001f)
        {
            screen = default;
            return false;
        }

        // NDC x in -1..1 maps to 0..1 across the width, and y is flipped so +1 is the top. For
        // example, NDC (0, 0) lands at origin + size * 0.5.
        screen = origin + new Vector2(clip.X / clip.W * 0.5f + 0.5f, 0.5f - clip.Y / clip.W * 0.5f) * size;
        return float.IsFinite(screen.X) && float.IsFinite(screen.Y);
    }

    /// <summary>
    /// Signed scale factor for the dragged handle, measured along the segment joining it
    /// to its anchor on screen. A handle on the box wall scales one axis only; a corner
    /// handle scales all three and keeps its proportions. Factor 1 is no change.
    /// </summary>
    private float BoundsFactor(Vector2 mouse)
    {
        if (_boundsStartBox is not { } box)
        {
            return 1;
        }

        // The view, projection and world captured at mouse-down are used, so the measuring frame
        // stays fixed for the whole drag even if the camera moves.
        Matrix4x4 vp = _boundsStartView * _boundsStartProjection;
        Vector3 point = BoundsHandlePoint(box, _boundsHandle);
        Vector3 middle = (box.Minimum + box.Maximum) * 0.5f;
        Vector3 anchor = _boundsShift ? middle : 2 * middle - point;

        // The anchor is the point on the far side of the middle, or the middle itself
        // while Shift was held at mouse-down.
        if (
            !BoundsProject(point, _boundsStartWorld, vp, Viewport.Origin, Viewport.Size, out Vector2 handleOnScreen)
            || !BoundsProject(anchor, _boundsStartWorld, vp, Viewport.Origin, Viewport.Size, out Vector2 anchorOnScreen)
        )
        {
            return 1;
        }

        Vector2 measure = handleOnScreen - anchorOnScreen;
        // Squared length: 12 * 12 below means the handle and anchor are less than 12 px apart on
        // screen.
        float span = measure.LengthSquared();

        // A handle sitting on the flattened axis would divide by nothing; holding still is
        // better than a burst of NaN from the one frame the camera looks along it.
        if (span < 12 * 12)
        {
            return 1;
        }

        // Projection is what makes a handle nearer the camera move faster. Carrying the
        // grab through it keeps the handle where it was grabbed instead of skating off.
        float factor = Vector2.Dot(handleOnScreen + (mouse - _boundsMouse) - anchorOnScreen, measure) / span;

        // The snap control is held by default when the checkbox is off, like every other
        // tool. A zero scale would flatten the box and could not be undone.
        if (Viewport.Snap != _controlHeld)
        {
            float step = Math.Max(Viewport.SnapScale, 0.001f);
            factor = MathF.Round(factor / step) * step;
        }

        return Math.Clamp(factor, 0.01f, 10000f);
    }

    private int BoundsHandleAt(Vector2 mouse)
    {
        if (_boundsBox is not { } box)
        {
            return -1;
        }

        Matrix4x4 vp = Viewport.View * Viewport.Projection;
        int best = -1;
        // Only handles within 9 px (compared squared) can be hit. The strict < keeps the
        // lower-numbered handle on a tie.
        float bestDistance = 9 * 9;
        for (int handle = 0; handle < BoundsHandles; handle++)
        {
            if (!BoundsProject(BoundsHandlePoint(box, handle), _boundsWorld, vp, Viewport.Origin, Viewport.Size, out Vector2 screen))
            {
                continue;
            }
            float distance = Vector2.DistanceSquared(mouse, screen);
            if (distance < bestDistance)
            {
                bestDistance = distance;
                best = handle;
            }
        }

        return best;
    }

    /// <summary>
    /// Object-box dragging, like the ground bake, is not an editor tool and cannot be
    /// cancelled by switching away: it runs to mouse-up and is committed.
    /// </summary>
    private bool HandleBoundsMouse(Vector2 mouse, int button, bool down)
    {
        // While a handle is held, every mouse event is consumed here and returns true.
        if (_boundsHandle >= 0)
        {
            if (button == 0 && !down)
            {
                _boundsHandle = -1;
                try
                {
                    // A failed commit cancels the edit and reports the message instead of leaving
                    // it half-applied.
                    _session.CommitEdit();
                }
                catch (Exception exception)
                {
                    Cancel();
                    _session.ReportError(exception.Message);
                }
                return true;
            }
            if (button > 0 && down)
            {
                // Any other button pressed mid-drag abandons the resize.
                Cancel();
                return true;
            }

            // Each move recomputes the matrix from the captured start box and world, not from the
            // last frame, so small errors never accumulate.
            TryAction(() =>
            {
                if (_boundsStartBox != null && _session.BeginEdit())
                {
                    _session.SetWorldMatrix(
                        BoundsResize(
                            _boundsStartBox,
                            _boundsStartWorld,
                            _boundsHandle,
                            BoundsFactor(mouse),
                            _boundsShift
                        )
                    );
                }
            }
            );
            return true;
        }

        if (
            !Viewport.ShowBounds
            || _boundsBox is not { } box
            || !Viewport.Contains(mouse)
        )
        {
            _boundsHover = -1;
            return false;
        }

        // Hover is suppressed while the gizmo is in use or the camera is being navigated.
        _boundsHover = _gizmoUsing || _navigationButton >= 0 ? -1 : BoundsHandleAt(mouse);
        // A drag starts only on a left press over a hovered handle when no ImGui item, popup or
        // mouse capture claims the input. Otherwise the event is left to other handlers.
        if (
            button != 0
            || !down
            || _boundsHover < 0
            || ImGui.IsAnyItemActive()
            || ImGui.IsPopupOpen("", ImGuiPopupFlags.AnyPopup)
            || ImGui.GetIO().WantCaptureMouse
        )
        {
            return false;
        }

        // Only what was on screen can be dragged, and only the node that was drawn.
        EditorFrame start = _session.Read("");
        // The box under the cursor was computed for _boundsNode at _boundsRevision; if the session
        // has moved on, the drawn handles no longer match the node.
        if (start.SelectionId != _boundsNode
            || start.Revision != _boundsRevision
            || !start.CanManipulate)
        {
            return false;
        }

        bool began = false;
        TryAction(() => began = _session.BeginEdit());
        if (!began)
        {
            return false;
        }

        // Everything BoundsFactor and BoundsResize need is snapshotted here, including whether
        // Shift chooses scaling about the middle, and _pickCandidate is cleared.
        _boundsHandle = _boundsHover;
        _boundsMouse = mouse;
        _boundsStartBox = _boundsBox;
        _boundsStartWorld = _boundsWorld;
        _boundsStartView = Viewport.View;
        _boundsStartProjection = Viewport.Projection;
        _boundsShift = ImGui.GetIO().KeyShift;
        _pickCandidate = false;
        return true;
    }

    private void DrawBounds(EditorFrame frame)
    {
        if (
            !Viewport.ShowBounds
            || !frame.CanManipulate
            || !frame.MakesSurface
            || frame.IsBone
        )
        {
            // Clearing the box also makes HandleBoundsMouse ignore the mouse, and resetting the
            // node forces a fresh read when the box is shown again.
            _boundsBox = null;
            _boundsNode = Guid.Empty;
            return;
        }

        // Re-read only when something changed and no handle is held: during a drag the
        // captured box is the one being edited.
        if (_boundsHandle < 0 && (frame.SelectionId != _boundsNode || frame.Revision != _boundsRevision))
        {
            _boundsNode = frame.SelectionId;
            _boundsRevision = frame.Revision;
            try
            {
                _boundsBox = _session.GetLocalBounds();
            }
            catch
            {
                // If the bounds cannot be read, the box simply is not drawn or hit-tested until
                // the selection or revision changes again.
                _boundsBox = null;
            }
        }

        // The live world is refreshed every frame for drawing and hit-testing; the drag itself
        // uses _boundsStartWorld.
        _boundsWorld = frame.World;
        if (_boundsBox is not { } box)
        {
            return;
        }

        Matrix4x4 vp = Viewport.View * Viewport.Projection;
        ImDrawListPtr list = ImGui.GetBackgroundDrawList();
        list.PushClipRect(Viewport.Origin, Viewport.Origin + Viewport.Size, true);

        // Edges first, from the eight corners in handle order 6..13.
        Vector2[] corner = new Vector2[8];
        bool[] cornerVisible = new bool[8];
        // A corner that fails projection is marked invisible, and every edge touching it is
        // skipped rather than drawn to a bogus point.
        for (int i = 0; i < 8; i++)
        {
            cornerVisible[i] = BoundsProject(
                BoundsHandlePoint(box, 6 + i),
                frame.World,
                vp,
                Viewport.Origin,
                Viewport.Size,
                out corner[i]
            );
        }
        for (int i = 0; i < 8; i++)
        {
            for (int bit = 1; bit < 8; bit <<= 1)
            {
                // Each edge joins corner i to the corner differing in one bit, taken only from the
                // side where that bit is clear. Four corners per bit times three bits gives each
                // of the 12 edges exactly once.
                if ((i & bit) != 0 || !cornerVisible[i] || !cornerVisible[i | bit])
                {
                    continue;
                }
                // A thick translucent dark line under a thin light one keeps edges readable on any
                // background.
                list.AddLine(corner[i], corner[i | bit], 0xb0000000, 3);
                list.AddLine(corner[i], corner[i | bit], 0xffe8e8e8, 1);
            }
        }

        // Handles, on top. Face handles carry their axis colour, corners are white, and
        // the held or hovered handle is highlighted.
        for (int handle = 0; handle < BoundsHandles; handle++)
        {
            if (!BoundsProject(BoundsHandlePoint(box, handle), frame.World, vp, Viewport.Origin, Viewport.Size, out Vector2 screen))
            {
                continue;
            }

            // While a handle is held only that one is highlighted, even if the cursor passes over
            // another.
            bool highlight = handle == _boundsHandle || (_boundsHandle < 0 && handle == _boundsHover);
            uint color = highlight
                ? 0xff33aaff
                : handle >= 6 ? 0xffffffff : handle / 2 == 0 ? 0xff5050f0 : handle / 2 == 1 ? 0xff50c850 : 0xfff09050;
            float size = highlight ? 5.5f : 4;
            if (handle < 6)
            {
                // Face handles are squares and corners are circles, each over a slightly larger
                // black backing.
                list.AddRectFilled(screen - new Vector2(size + 1.5f), screen + new Vector2(size + 1.5f), 0xff000000);
                list.AddRectFilled(screen - new Vector2(size), screen + new Vector2(size), color);
            }
            else
            {
                list.AddCircleFilled(screen, size + 1.5f, 0xff000000);
                list.AddCircleFilled(screen, size, color);
            }
        }

        if (_boundsHandle >= 0)
        {
            // Each row length of the world's upper 3x3 is that local axis's scale, so this shows
            // the box's world size. For example, a local width of 2 under a row length of 3 reads
            // 6.
            Vector3 extent = (box.Maximum - box.Minimum) * new Vector3(
                new Vector3(frame.World.M11, frame.World.M12, frame.World.M13).Length(),
                new Vector3(frame.World.M21, frame.World.M22, frame.World.M23).Length(),
                new Vector3(frame.World.M31, frame.World.M32, frame.World.M33).Length()
            );
            list.AddText(
                Viewport.Origin + new Vector2(14, Viewport.Size.Y - 26),
                0xffffffff,
                $"{extent.X:0.###} x {extent.Y:0.###} x {extent.Z:0.###}{(_boundsShift ? "  about the middle" : "")}"
            );
        }

        list.PopClipRect();
    }

    /// <summary>
    /// A non-empty path loads a saved asset; otherwise the given draft is used, or an empty draft.
    /// If loading fails, the error is reported and the current character state is left untouched.
    /// </summary>
    private void BeginCharacter(string path, EditorCharacterDraft? draft)
    {
        _characterError = "";
        try
        {
            _character = path.Length > 0
                ? _session.ReadCharacterAsset(path)
                : draft ?? new EditorCharacterDraft("", "", [], [], 0);
        }
        catch (Exception exception)
        {
            _session.ReportError(exception.Message);
            return;
        }
        _characterPath = path;
        // The draft is marked for the project only when the asset browser is in project mode and a
        // project folder exists.
        _characterToProject = _assetsProject && !string.IsNullOrEmpty(_assets?.ProjectFolder);
        _characterClip = _character.Clips.Length > 0 ? 0 : -1;
        _characterTime = 0;
        _characterPlaying = true;
        // The old preview is dropped before inspection so a stale image or render from a previous
        // character is never shown.
        CloseCharacterPreview();
        Reinspect();
        _openCharacter = true;
    }

    internal void BeginCharacterFromScene(Guid nodeId)
    {
        try
        {
            BeginCharacter("", _session.CharacterFromMesh(nodeId));
        }
        catch (Exception exception)
        {
            _session.ReportError(exception.Message);
        }
    }

    private void Reinspect()
    {
        // Without a model there is nothing to inspect, which also stops previews, since
        // UpdateCharacterPreview needs an info summary.
        if (_character is not { Model.Length: > 0 })
        {
            _characterInfo = null;
            return;
        }
        try
        {
            _characterInfo = _session.InspectCharacter(_character);
        }
        catch (Exception exception)
        {
            _characterInfo = null;
            // Inspection errors go to the character window's error text rather than the session
            // report.
            _characterError = exception.Message;
        }
    }

    private void ChangeCharacter(Func<EditorCharacterDraft, EditorCharacterDraft> change)
    {
        if (_character is null)
        {
            return;
        }

        try
        {
            // The change is applied to a copy; if it throws, the previous draft stays and only the
            // error message changes.
            _character = change(_character);
            _characterError = "";
        }
        catch (Exception exception)
        {
            _characterError = exception.Message;
            return;
        }

        Reinspect();
        // This keeps the selected clip valid after clips change. For example, index 4 with 3 clips
        // becomes 2, any index with no clips becomes -1, and -1 with clips available becomes 0.
        if (_characterClip >= _character.Clips.Length)
        {
            _characterClip = _character.Clips.Length - 1;
        }
        if (_characterClip < 0 && _character.Clips.Length > 0)
        {
            _characterClip = 0;
        }
    }

    private void ChooseCharacterModel(string path) =>
        ChangeCharacter(character => character with { Model = path, Clips = [], Materials = [] });

    private void BeginCharacterSlotMaterial(EditorMeshSlot slot)
    {
        BeginMeshSlotMaterial(slot);
        // The flag is set after BeginMeshSlotMaterial, which marks this material edit as belonging
        // to the character draft.
        _materialForCharacter = true;
    }

    private void SetCharacterMaterial(int slot, EditorMaterial material) =>
        ChangeCharacter(character => character with
        {
            Materials = character.Materials
                .Select((item, index) => index == slot ? material : item)
                .ToArray(),
        });

    private void UpdateCharacterPreview()
    {
        if (_characterTask is { IsCompleted: true })
        {
            if (_characterTask.IsCompletedSuccessfully)
            {
                if (_characterTask.Result is { } preview)
                {
                    if (_characterImage.Handle != 0)
                    {
                        // The old image is queued on _releasedImages instead of being released
                        // here.
                        _releasedImages.Add(_characterImage);
                    }
                    _characterImage = _renderer.CreateImage(preview.Width, preview.Height, preview.Rgba);
                }
                _characterPreviewError = "";
            }
            else
            {
                // A faulted task shows its innermost exception message; a task without an
                // exception, such as a cancelled one, gets the fixed text.
                _characterPreviewError = _characterTask.Exception?.GetBaseException().Message
                    ?? "The preview could not be drawn.";
            }

            _characterTask = null;
        }

        long now = Environment.TickCount64;
        // The first tick after a reset gives zero, and long gaps are capped at a quarter second so
        // playback does not jump.
        float delta = _characterTick == 0 ? 0 : Math.Min((now - _characterTick) / 1000f, 0.25f);
        _characterTick = now;
        float clipDuration = CharacterClipDuration();
        if (_characterPlaying && clipDuration > 0)
        {
            // The time wraps within the clip. For example, time 1.9 plus 0.2 in a 2-second clip
            // becomes 0.1.
            _characterTime = (_characterTime + delta) % clipDuration;
        }

        if (
            _character is not { } draft
            || _characterInfo?.Summary is not { Length: > 0 }
            || _characterTask != null
        )
        {
            return;
        }

        // Tuple equality compares the arrays by reference, so any draft edit that builds new
        // arrays counts as a change. While playing, time changes every frame, so a new render
        // starts as soon as the previous one finishes.
        var shown = (
            draft.Model,
            draft.Clips,
            draft.Materials,
            draft.SmoothAngle,
            _characterClip,
            _characterTime
        );
        if (shown == _characterShown)
        {
            return;
        }
        _characterShown = shown;
        // The values are copied to locals so the background render uses this frame's state, not
        // fields changed later.
        int clip = _characterClip;
        // The pixel size follows DPI and is held to between 32 and 512.
        int size = Math.Clamp((int)(CharacterPreviewSize * _frameDpi), 32, 512);
        float time = _characterTime;
        _characterTask = Task.Run(() => _session.RenderCharacterPreview(draft, clip, time, size));
    }

    private float CharacterClipDuration()
    {
        // Zero for no info or an out-of-range clip stops playback from advancing and keeps the
        // modulo from dividing by zero.
        return _characterInfo is { } info && _characterClip >= 0 && _characterClip < info.Clips.Length
            ? info.Clips[_characterClip].Duration
            : 0;
    }

    private void CloseCharacterPreview()
    {
        if (_characterImage.Handle != 0)
        {
            _releasedImages.Add(_characterImage);
        }
        _characterImage = default;
        // The running task is not awaited; dropping the reference means its result is never picked
        // up.
        _characterTask = null;
        // Clearing the shown key and tick makes the next update render fresh and start timing from
        // a zero delta.
        _characterShown = default;
        _characterTick = 0;
        _characterPreviewError = "";
    }
}
