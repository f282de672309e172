/*
 * Lets library assets be dragged into the scene and runs the modal popups and panel that manage
 * assets and bakes. A drag, begun elsewhere, leaves the asset in `_dragAsset`, with
 * `_dragMaterial` marking it as a material. It ends either in `AcceptAssetDrop` over a tree node
 * or in `DropAsset` over bare viewport. Popups open from one-shot `_open...` flags. Their errors
 * are kept in the shared `_assetError`, so a failed action leaves its popup open with the message.
 * Bakes run as a task that `AdvanceBake` polls and collects each frame.
 */
namespace BradeZo.UiInterop;

using System.Numerics;
using Hexa.NET.ImGui;

public sealed partial class ImGuiPrototypeLayer : IDisposable
{
    /// <summary>
    /// Acts only once the left button is up. The drag ends on that frame whether or not anything is
    /// dropped.
    /// </summary>
    void DropAsset()
    {
        // Released over the view, over empty space: the prefab goes there, or the material goes to what is
        // pointed at.
        if (_dragAsset is null || ImGui.IsMouseDown(ImGuiMouseButton.Left))
        {
            return;
        }
        var asset = _dragAsset;
        var material = _dragMaterial;
        // Cleared before the position checks, so releasing over another window or outside the view
        // cancels the drag instead of keeping it for a later frame.
        _dragAsset = null;
        var mouse = ImGui.GetIO().MousePos;
        // Any hovered ImGui window counts, even when an active item blocks it, so only bare
        // viewport takes the drop.
        if (!Viewport.Contains(mouse) || ImGui.IsWindowHovered(ImGuiHoveredFlags.AnyWindow | ImGuiHoveredFlags.AllowWhenBlockedByActiveItem))
        {
            return;
        }
        if (!material)
        {
            // Placed on whatever the mouse is over, so a prefab can be set onto a mesh.
            TryAction(() => _session.PlacePrefab(asset, Guid.Empty, DropPoint(mouse)));
            return;
        }
        // A material needs no point: `ApplyMaterialAt` gets the whole ray, from the mouse through
        // the view, to find its target.
        if (!ViewportRay(mouse, out var origin, out var direction))
        {
            return;
        }
        TryAction(() => _session.ApplyMaterialAt(asset, origin, direction));
    }

    /// <summary>
    /// Returns the first surface hit along the mouse ray; failing that, the point where the ray
    /// crosses the plane Y = 0; otherwise null. For example, origin (0, 5, 0) with direction (0,
    /// -1, 0) gives along = 5 and the point (0, 0, 0).
    /// </summary>
    Vector3? DropPoint(Vector2 mouse)
    {
        if (!ViewportRay(mouse, out var origin, out var direction))
        {
            return null;
        }
        var surfaceHit = _session.TraceSurface(origin, direction);
        if (surfaceHit.Hit)
        {
            return surfaceHit.Point;
        }
        // A ray almost parallel to the ground plane never meets it, and dividing by its Y would
        // blow up.
        if (float.Abs(direction.Y) < 1e-9f)
        {
            return null;
        }
        var along = -origin.Y / direction.Y;
        // A negative distance means the plane lies behind the camera, as when an eye above the
        // plane looks upward, so there is no point.
        return along > 0 ? origin + (direction * along) : null;
    }

    /// <summary>
    /// Checks both payload kinds on the current drop target. Each kind acts only when the pending
    /// drag is of that kind. Clearing `_dragAsset` ends the drag here, so `DropAsset` finds nothing
    /// left to drop.
    /// </summary>
    void AcceptAssetDrop(Guid nodeId)
    {
        if (ImGui.AcceptDragDropPayload(PrefabPayload) is { IsNull: false } drop && drop.IsDelivery())
        {
            if (_dragAsset is not null && !_dragMaterial)
            {
                var asset = _dragAsset;
                _dragAsset = null;
                // The node becomes the parent, and no position is given.
                TryAction(() => _session.PlacePrefab(asset, nodeId, null));
            }
        }
        if (ImGui.AcceptDragDropPayload(MaterialPayload) is { IsNull: false } m && m.IsDelivery())
        {
            if (_dragAsset is not null && _dragMaterial)
            {
                var asset = _dragAsset;
                _dragAsset = null;
                TryAction(() => _session.ApplyMaterial(asset, nodeId));
            }
        }
    }

    /// <summary>
    /// Draws the My library / This project pair and returns the same value it leaves in
    /// `toProject`. Without a project folder the choice is forced to My library and the project
    /// button is disabled.
    /// </summary>
    bool LibraryChoice(ref bool toProject, string label)
    {
        var hasProject = !string.IsNullOrEmpty(_assets?.ProjectFolder);
        if (!hasProject)
        {
            toProject = false;
        }
        // The "##" suffix keeps the widget IDs apart when several callers draw this pair in one
        // window, while the visible label stays the same.
        if (ImGui.RadioButton("My library##" + label, !toProject))
        {
            toProject = false;
        }
        ImGui.SameLine();
        ImGui.BeginDisabled(!hasProject);
        if (ImGui.RadioButton("This project##" + label, toProject))
        {
            toProject = true;
        }
        ImGui.EndDisabled();
        // This tests the project button, the last item drawn. `AllowWhenDisabled` is needed
        // because a disabled item otherwise reports no hover, so the tooltip would never show.
        if (!hasProject && ImGui.IsItemHovered(ImGuiHoveredFlags.AllowWhenDisabled))
        {
            ImGui.SetTooltip("Save the project first to give it a library.");
        }
        return toProject;
    }

    string LibraryFolder(bool toProject) => toProject ? _assets?.ProjectFolder ?? "" : Viewport.UserAssetFolder;

    /// <summary>
    /// Points the asset browser at what was just saved and shows it. The kind is 0 for prefabs and
    /// 1 for materials, as the callers pass. The workspace is saved without a toast, and the
    /// listing is refreshed so the new item appears.
    /// </summary>
    void ShowSaved(int kind, bool toProject)
    {
        _assetsKind = kind;
        _assetsProject = toProject;
        Viewport.ShowAssets = true;
        SaveWorkspace(toast: false);
        RefreshAssets();
    }

    /// <summary>
    /// Each `_open...` flag is turned into one `OpenPopup` call and then cleared, because opening
    /// again every frame would re-open a popup the user just closed.
    /// </summary>
    void AssetPopups()
    {
        if (_openSaveAsset)
        {
            ImGui.OpenPopup("Save to library");
            _openSaveAsset = false;
        }
        if (ImGui.BeginPopupModal("Save to library", ImGuiWindowFlags.AlwaysAutoResize))
        {
            ImGui.TextUnformatted(_saveMaterial ? "Save this primitive's material" : "Save as a prefab");
            // Focuses the name field only on the popup's first frame, so the user can type at once
            // without focus being pulled back every frame.
            if (ImGui.IsWindowAppearing())
            {
                ImGui.SetKeyboardFocusHere();
            }
            ImGui.SetNextItemWidth(300f);
            // `EnterReturnsTrue` makes Enter in the name field act like the Save button. Names are
            // limited to 80 characters.
            var enter = ImGui.InputText("Name", ref _saveName, 80, ImGuiInputTextFlags.EnterReturnsTrue);
            LibraryChoice(ref _saveToProject, "save");
            ImGui.TextDisabled(_saveMaterial ? "The material is saved with copies of its textures." : "The object and its children are saved with copies of their textures.");
            if (_assetError.Length > 0)
            {
                ImGui.TextWrapped(_assetError);
            }
            if (ImGui.Button("Save") || enter)
            {
                try
                {
                    if (_saveMaterial)
                    {
                        _session.SaveNodeMaterial(_saveNode, LibraryFolder(_saveToProject), _saveName);
                    }
                    else
                    {
                        _session.SavePrefab(_saveNode, LibraryFolder(_saveToProject), _saveName);
                    }
                    // Failures throw before this line, so the browser only switches after a
                    // successful save.
                    ShowSaved(_saveMaterial ? 1 : 0, _saveToProject);
                    ImGui.CloseCurrentPopup();
                }
                catch (Exception error)
                {
                    // The popup stays open and shows the message under the fields until the next
                    // attempt.
                    _assetError = error.Message;
                }
            }
            ImGui.SameLine();
            if (ImGui.Button("Cancel"))
            {
                ImGui.CloseCurrentPopup();
            }
            ImGui.EndPopup();
        }
        // `MaterialPopup` is not drawn at all while `_characterOpen` is set.
        CharacterPopup();
        if (!_characterOpen)
        {
            MaterialPopup();
        }
        RenameAndDeletePopups();
    }

    /// <summary>
    /// Edits one of three targets. A mesh or character slot is chosen when `_materialSlot` &gt;= 0.
    /// A new asset applies when there is no path and no slot, and it asks for a name and library.
    /// Otherwise the asset at `_materialPath` is edited. Every widget edits the local record
    /// through `with`, and changes reach `_material` only at the end of the frame. `unsafe` is
    /// needed for the null pointer passed to `ImTextureRef`.
    /// </summary>
    unsafe void MaterialPopup()
    {
        if (_openMaterial)
        {
            ImGui.OpenPopup("Material asset");
            _openMaterial = false;
        }
        // When the modal is not open, any preview image or pending preview task is released, so
        // nothing lingers after the popup is gone.
        if (!ImGui.BeginPopupModal("Material asset", ImGuiWindowFlags.AlwaysAutoResize))
        {
            if (_previewImage.Handle != 0 || _previewTask is not null)
            {
                CloseMaterialPreview();
            }
            return;
        }
        var onMesh = _materialSlot >= 0;
        var fresh = _materialPath.Length == 0 && !onMesh;
        UpdateMaterialPreview();
        ImGui.BeginGroup();
        if (_previewImage.Handle != 0)
        {
            ImGui.Image(new ImTextureRef(null, _previewImage), new Vector2(MaterialPreviewSize));
        }
        else
        {
            ImGui.Dummy(new Vector2(MaterialPreviewSize));
        }
        ImGui.TextDisabled(_previewError.Length > 0 ? _previewError : _previewTask is null ? "Preview" : "Updating...");
        ImGui.EndGroup();
        ImGui.SameLine();
        ImGui.BeginGroup();
        ImGui.TextUnformatted(onMesh
            ? (_materialForCharacter ? "Character material: " : "Mesh material: ") + _materialName
            : fresh ? "New material" : "Edit " + _materialName);
        if (fresh)
        {
            if (ImGui.IsWindowAppearing())
            {
                ImGui.SetKeyboardFocusHere();
            }
            ImGui.SetNextItemWidth(260f);
            ImGui.InputText("Name", ref _materialName, 80);
            LibraryChoice(ref _materialToProject, "material");
        }
        // Locals are needed because the ImGui widgets take `ref` arguments; the record is only
        // replaced when a widget reports a change.
        var material = _material;
        var colour = material.Color;
        var metallic = material.Metallic;
        var roughness = material.Roughness;
        var emission = material.Emission;
        var transmission = material.Transmission;
        var refraction = material.RefractiveIndex;
        var tiling = material.Tiling;
        var normalStrength = material.NormalStrength;
        var height = material.HeightAmount;
        var heightMid = material.HeightMid;
        var mapping = material.Mapping;
        ImGui.SeparatorText("Surface");
        ImGui.SetNextItemWidth(260f);
        if (ImGui.ColorEdit3("Colour", ref colour))
        {
            // Clamping keeps every channel within 0..1 whatever the colour widget returns.
            material = material with { Color = Vector3.Clamp(colour, Vector3.Zero, Vector3.One) };
        }
        ImGui.SetNextItemWidth(260f);
        if (ImGui.SliderFloat("Metallic", ref metallic, 0f, 1f))
        {
            material = material with { Metallic = metallic };
        }
        ImGui.SetNextItemWidth(260f);
        if (ImGui.SliderFloat("Roughness", ref roughness, 0.02f, 1f))
        {
            material = material with { Roughness = roughness };
        }
        ImGui.SetNextItemWidth(260f);
        if (ImGui.SliderFloat("Glow", ref emission, 0f, 10f))
        {
            material = material with { Emission = emission };
        }
        ImGui.SetNextItemWidth(260f);
        if (ImGui.SliderFloat("Glass", ref transmission, 0f, 1f))
        {
            material = material with { Transmission = transmission };
        }
        if (ImGui.IsItemHovered())
        {
            ImGui.SetTooltip("How much light goes through, as through glass. Shown in rendered stills.");
        }
        // This tests the record, not the old local, so Refraction appears on the same frame Glass
        // first goes above zero.
        if (material.Transmission > 0)
        {
            ImGui.SetNextItemWidth(260f);
            if (ImGui.SliderFloat("Refraction", ref refraction, 1f, 3f))
            {
                material = material with { RefractiveIndex = refraction };
            }
        }
        ImGui.SeparatorText("Textures");
        // Mesh materials follow the mesh's UVs, so no projection mapping is offered for them.
        if (onMesh)
        {
            ImGui.TextDisabled("Read by the mesh's own texture coordinates (UVs).");
        }
        else
        {
            ImGui.SetNextItemWidth(260f);
            if (ImGui.Combo("Mapping", ref mapping, MappingNames, MappingNames.Length))
            {
                material = material with { Mapping = mapping };
            }
        }
        ImGui.SetNextItemWidth(260f);
        if (ImGui.DragFloat("Tiling", ref tiling, 0.01f, 0.01f, 100f))
        {
            // Clamped again so the stored tiling stays within 0.01..100 even if a typed value
            // passes the drag limits.
            material = material with { Tiling = Math.Clamp(tiling, 0.01f, 100f) };
        }
        if (ImGui.IsItemHovered())
        {
            ImGui.SetTooltip(onMesh
                ? "Repeats across the mesh's texture coordinates: 1 lays the pictures as the model was made."
                : "Repeats per scene unit; round the axis for spherical and cylindrical mapping.");
        }
        var uvScale = material.UvScale;
        var uvOffset = material.UvOffset;
        if (ImGui.DragFloat2("Scale U / V", ref uvScale, 0.005f, 0.0001f, 10000f))
        {
            material = material with { UvScale = Vector2.Clamp(uvScale, new Vector2(0.0001f), new Vector2(10000f)) };
        }
        if (ImGui.IsItemHovered())
        {
            ImGui.SetTooltip("How wide and tall one repeat of the textures is, on top of the tiling: 2 makes it twice as big.");
        }
        if (ImGui.DragFloat2("Shift U / V", ref uvOffset, 0.002f, -1e6f, 1e6f))
        {
            material = material with { UvOffset = uvOffset };
        }
        if (ImGui.IsItemHovered())
        {
            ImGui.SetTooltip("Slides the textures across the surface, in repeats.");
        }
        var uvRotation = material.UvRotation;
        if (ImGui.DragFloat("Rotation", ref uvRotation, 0.5f, -36000f, 36000f, "%.1f deg"))
        {
            // Non-finite input, such as NaN or infinity, resets the rotation to 0 instead of being
            // stored.
            material = material with { UvRotation = float.IsFinite(uvRotation) ? Math.Clamp(uvRotation, -36000f, 36000f) : 0f };
        }
        if (ImGui.IsItemHovered())
        {
            ImGui.SetTooltip("Turns the textures on the surface, anticlockwise.");
        }
        // Slot 6, whose path drives the height sliders below, is not offered for mesh materials.
        for (var slot = 0; slot < TextureSlotNames.Length; slot++)
        {
            if (onMesh && slot == 6)
            {
                continue;
            }
            // The Browse and Clear labels repeat in every row, so each row gets its own ID scope.
            ImGui.PushID(slot);
            var path = material.Maps[slot];
            ImGui.AlignTextToFramePadding();
            ImGui.TextUnformatted(TextureSlotNames[slot]);
            ImGui.SameLine(110f);
            var name = path.Length == 0 ? "none" : Path.GetFileName(path);
            // Long names are cut to 21 characters plus "...", 24 in all. A 30-character file name
            // therefore shows its first 21 characters and the dots.
            if (name.Length > 24)
            {
                name = name[..21] + "...";
            }
            if (path.Length == 0)
            {
                ImGui.TextDisabled(name);
            }
            else
            {
                ImGui.TextUnformatted(name);
            }
            if (path.Length > 0 && ImGui.IsItemHovered())
            {
                ImGui.SetTooltip(path);
            }
            ImGui.SameLine(300f);
            // A lambda that captured the for variable would share one variable across all rows, so
            // each row keeps its own copy.
            var chosenSlot = slot;
            if (ImGui.Button("Browse..."))
            {
                TryAction(() => BrowseMapForMaterial(chosenSlot));
            }
            ImGui.SameLine();
            ImGui.BeginDisabled(path.Length == 0);
            if (ImGui.Button("Clear"))
            {
                // `with` copies the array reference, not the array, so the map list is cloned.
                // Editing it in place would also change the record still held in `_material`.
                var maps = (string[])material.Maps.Clone();
                maps[slot] = "";
                material = material with { Maps = maps };
            }
            ImGui.EndDisabled();
            ImGui.PopID();
        }
        if (material.Maps[1].Length > 0)
        {
            ImGui.SetNextItemWidth(260f);
            if (ImGui.SliderFloat("Normal strength", ref normalStrength, 0f, 4f))
            {
                material = material with { NormalStrength = normalStrength };
            }
        }
        if (material.Maps[6].Length > 0)
        {
            ImGui.SetNextItemWidth(260f);
            if (ImGui.DragFloat("Height amount", ref height, 0.002f, 0f, 10f))
            {
                material = material with { HeightAmount = Math.Clamp(height, 0f, 10f) };
            }
            if (ImGui.IsItemHovered())
            {
                ImGui.SetTooltip("How far, in scene units, the height map moves the surface from black to white.");
            }
            ImGui.SetNextItemWidth(260f);
            if (ImGui.SliderFloat("Height middle", ref heightMid, 0f, 1f))
            {
                material = material with { HeightMid = heightMid };
            }
            if (ImGui.IsItemHovered())
            {
                ImGui.SetTooltip("The grey that leaves the surface where it is.");
            }
        }
        // Only a hint: the glow map is kept but has no effect while Glow is at zero.
        if (material.Maps[5].Length > 0 && material.Emission <= 0f)
        {
            ImGui.TextDisabled("A glow texture shows once Glow is above zero.");
        }
        // `with` always makes a new instance, so a reference change means some widget edited the
        // material this frame. Bumping `_previewWanted` lets the preview update catch up.
        if (!ReferenceEquals(material, _material))
        {
            _material = material;
            _previewWanted++;
        }
        ImGui.EndGroup();
        if (_assetError.Length > 0)
        {
            ImGui.TextWrapped(_assetError);
        }
        // The button is labelled Apply for slot edits and Save for library assets.
        if (ImGui.Button(onMesh ? "Apply" : "Save"))
        {
            try
            {
                if (_materialForCharacter)
                {
                    SetCharacterMaterial(_materialSlot, _material);
                }
                else if (onMesh)
                {
                    // The mesh change goes inside an edit. On failure the edit is cancelled, and
                    // the error is rethrown to the outer catch, which shows it.
                    if (_session.BeginEdit())
                    {
                        try
                        {
                            _session.SetMeshMaterial(_materialSlot, _material);
                            _session.CommitEdit();
                        }
                        catch
                        {
                            _session.CancelEdit();
                            throw;
                        }
                    }
                }
                else
                {
                    _session.SaveMaterialAsset(LibraryFolder(_materialToProject), _materialName, _material, _materialPath);
                    // A new asset shows the library the user chose; an edited one shows the
                    // library already being browsed.
                    ShowSaved(1, fresh ? _materialToProject : _assetsProject);
                }
                // The preview is released before the popup closes. Once closed, the popup skips
                // its cleanup path while both image and task are empty.
                CloseMaterialPreview();
                ImGui.CloseCurrentPopup();
            }
            catch (Exception error)
            {
                _assetError = error.Message;
            }
        }
        ImGui.SameLine();
        if (ImGui.Button("Cancel"))
        {
            CloseMaterialPreview();
            ImGui.CloseCurrentPopup();
        }
        ImGui.EndPopup();
    }

    /// <summary>
    /// Both popups act on the asset path in `_assetTarget`, and use the same one-shot flags and
    /// error handling as the save popup.
    /// </summary>
    void RenameAndDeletePopups()
    {
        if (_openRenameAsset)
        {
            ImGui.OpenPopup("Rename asset");
            _openRenameAsset = false;
        }
        if (ImGui.BeginPopupModal("Rename asset", ImGuiWindowFlags.AlwaysAutoResize))
        {
            if (ImGui.IsWindowAppearing())
            {
                ImGui.SetKeyboardFocusHere();
            }
            ImGui.SetNextItemWidth(300f);
            var enter = ImGui.InputText("Name", ref _renameAssetText, 80, ImGuiInputTextFlags.EnterReturnsTrue);
            if (_assetError.Length > 0)
            {
                ImGui.TextWrapped(_assetError);
            }
            if (ImGui.Button("Rename") || enter)
            {
                try
                {
                    _session.RenameAsset(_assetTarget, _renameAssetText);
                    RefreshAssets();
                    ImGui.CloseCurrentPopup();
                }
                catch (Exception error)
                {
                    _assetError = error.Message;
                }
            }
            ImGui.SameLine();
            if (ImGui.Button("Cancel"))
            {
                ImGui.CloseCurrentPopup();
            }
            ImGui.EndPopup();
        }
        if (_openDeleteAsset)
        {
            ImGui.OpenPopup("Delete asset");
            _openDeleteAsset = false;
        }
        if (ImGui.BeginPopupModal("Delete asset", ImGuiWindowFlags.AlwaysAutoResize))
        {
            ImGui.TextUnformatted("Move '" + _assetTargetName + "' to the Recycle Bin?");
            // The warning depends on a `.pmcharacter` extension, compared without regard to case.
            ImGui.TextDisabled(_assetTarget.EndsWith(".pmcharacter", StringComparison.OrdinalIgnoreCase)
                ? "Characters already placed in scenes lose their model and animations, which are kept in it."
                : "Objects already in scenes keep their shape and settings, but lose any textures they take from it.");
            if (_assetError.Length > 0)
            {
                ImGui.TextWrapped(_assetError);
            }
            if (ImGui.Button("Delete"))
            {
                try
                {
                    _session.DeleteAsset(_assetTarget);
                    RefreshAssets();
                    ImGui.CloseCurrentPopup();
                }
                catch (Exception error)
                {
                    _assetError = error.Message;
                }
            }
            ImGui.SameLine();
            if (ImGui.Button("Cancel"))
            {
                ImGui.CloseCurrentPopup();
            }
            ImGui.EndPopup();
        }
    }

    public bool BakePanelOpen => _bakeOpen;
    /// <summary>
    /// True only while a bake task exists and has not completed. A finished task still held before
    /// `AdvanceBake` collects it reads as not running.
    /// </summary>
    public bool BakeRunning => _bakeTask is { IsCompleted: false };
    public string BakeMessage => _bakeMessage;
    /// <summary>
    /// Assigning null stores default settings instead, so the panel always has settings to read.
    /// </summary>
    public BakeSettings BakePanelSettings { get => _bakeSettings; set => _bakeSettings = value ?? new BakeSettings(); }

    public void OpenBakePanel()
    {
        _bakeOpen = true;
    }

    /// <summary>
    /// Frames the viewport on the bake camera and stores the frame as a guide. Alongside it, the
    /// view, projection, scene identity, revision, selection and time are captured at that moment.
    /// Returns false and reports the message if checking, sizing or framing throws.
    /// </summary>
    public bool FrameBakeView()
    {
        try
        {
            // Framing needs no bake images, whatever the maps chosen, so it checks with
            // requireImages: false. StartBake passes true.
            var settings = _bakeSettings.Checked(requireImages: false);
            var frame = BakeFrame.Create(_session.GetBakeBounds(settings.EntireScene), settings);
            // The editing viewport has finite clip distances.
            if (frame.Far > 299f || frame.WorldSize.Length() > 900)
            {
                throw new InvalidOperationException("This model can be baked, but is too large for the editing viewport's range.");
            }
            Viewport.FrameBake(frame);
            // A stale interaction started before the view change must not become a left-button-held drag when
            // this panel closes.
            _pickCandidate = false;
            _bakeGuide = frame;
            _bakeGuideSettings = settings;
            _bakeGuideView = Viewport.View;
            _bakeGuideProjection = Viewport.Projection;
            var frameIdentity = _session.Read(string.Empty);
            _bakeGuideScene = frameIdentity.SceneIdentity;
            _bakeGuideRevision = frameIdentity.Revision;
            _bakeGuideSelection = frameIdentity.SelectionId;
            _bakeGuideTime = frameIdentity.Time;
            _bakeMessage = "The cyan rectangle is the bake image. Baking always frames the chosen object and axis.";
            return true;
        }
        catch (Exception error)
        {
            _bakeMessage = error.Message;
            _session.ReportError(error.Message);
            return false;
        }
    }

    public void StartBake(string manifestPath)
    {
        ObjectDisposedException.ThrowIf(_disposed, this);
        // Collecting a finished bake first clears `_bakeTask`, so a completed bake does not block
        // a new one.
        AdvanceBake();
        if (_bakeTask is not null)
        {
            throw new InvalidOperationException("A bake is already running.");
        }
        _bakeCancellation = new CancellationTokenSource();
        _bakeProgress = 0f;
        _bakeMessage = "Preparing the current pose...";
        try
        {
            // The progress callback stores each reported value in `_bakeProgress`, which the
            // panel's progress bar reads.
            _bakeTask = _session.BakeAsync(_bakeSettings.Checked(requireImages: true), manifestPath, value => _bakeProgress = value, _bakeCancellation.Token);
        }
        catch (Exception error)
        {
            _bakeMessage = "Bake failed: " + error.Message;
            _bakeCancellation.Dispose();
            _bakeCancellation = null;
            throw;
        }
    }

    /// <summary>
    /// Does nothing when no bake has a token source.
    /// </summary>
    public void CancelBake() => _bakeCancellation?.Cancel();

    /// <summary>
    /// Acts only on a completed task. `GetResult` rethrows the task's own exception, so
    /// cancellation can be told apart from failure. The task and token source are then cleared for
    /// the next bake.
    /// </summary>
    void AdvanceBake()
    {
        if (_bakeTask is not { IsCompleted: true } task)
        {
            return;
        }
        try
        {
            var result = task.GetAwaiter().GetResult();
            _bakeMessage = $"Wrote {result.Images.Count} PNG images and {result.ManifestPath}";
        }
        catch (OperationCanceledException)
        {
            _bakeMessage = "Bake cancelled. Previous images were kept.";
        }
        catch (Exception error)
        {
            _bakeMessage = "Bake failed: " + error.Message;
        }
        _bakeTask = null;
        _bakeCancellation?.Dispose();
        _bakeCancellation = null;
    }

    /// <summary>
    /// Collects a finished bake even while the panel is closed, so results and messages are never
    /// left pending.
    /// </summary>
    void BakePanel()
    {
        AdvanceBake();
        if (!_bakeOpen)
        {
            return;
        }
        ImGui.SetNextWindowPos(Viewport.Origin + new Vector2(16f), ImGuiCond.FirstUseEver);
        // Default size on first use follows the viewport less 32 pixels, limited to 320..460 wide
        // and 300..620 tall. A 1000 x 500 viewport gives 460 x 468.
        ImGui.SetNextWindowSize(new Vector2(MathF.Min(460f, MathF.Max(320f, Viewport.Size.X - 32f)), MathF.Min(620f, MathF.Max(300f, Viewport.Size.Y - 32f))), ImGuiCond.FirstUseEver);
        if (!ImGui.Begin("Bake decals & sprites", ref _bakeOpen, ImGuiWindowFlags.NoCollapse | ImGuiWindowFlags.NoSavedSettings))
        {
            // `End` must follow `Begin` even when the window reports nothing to draw.
            ImGui.End();
            return;
        }
        var settings = _bakeSettings;
        var busy = _bakeTask is not null;
        // While a bake exists, all settings and the bake buttons are disabled. Two nested disabled
        // scopes close at the two `EndDisabled` calls below.
        ImGui.BeginDisabled(busy);
        var source = settings.EntireScene ? 1 : 0;
        var axis = (int)settings.Axis;
        var width = settings.Width;
        var height = settings.Height;
        // Samples per axis map to combo indices: 4 to 2, 2 to 1, anything else to 0. The
        // write-back below reverses this, so 4 per axis shows as "16 samples".
        var sampleChoice = settings.SamplesPerAxis == 4 ? 2 : settings.SamplesPerAxis == 2 ? 1 : 0;
        var edgePadding = settings.EdgePadding;
        var directX = settings.DirectXNormals ? 1 : 0;
        var margin = settings.Margin;
        var occlusion = settings.OcclusionDistance;
        var overwrite = settings.Overwrite;
        ImGui.Combo("Source", ref source, "Selection only\0Entire visible scene\0");
        // The index is clamped so an out-of-range axis still gets a label.
        if (ImGui.BeginCombo("Camera axis", BakeAxes[Math.Clamp(axis, 0, 5)]))
        {
            for (var index = 0; index < BakeAxes.Length; index++)
            {
                if (ImGui.Selectable(BakeAxes[index], axis == index))
                {
                    axis = index;
                }
            }
            ImGui.EndCombo();
        }
        ImGui.InputInt("Width", ref width);
        ImGui.InputInt("Height", ref height);
        ImGui.SliderFloat("Frame margin (%)", ref margin, 0f, 40f, "%.1f");
        ImGui.Combo("Antialiasing", ref sampleChoice, "1 sample\0 4 samples\0 16 samples\0");
        ImGui.Combo("Normal convention", ref directX, "OpenGL (+Y)\0DirectX (-Y)\0");
        ImGui.SliderInt("Transparent edge padding", ref edgePadding, 0, 16);
        if (ImGui.IsItemHovered())
        {
            ImGui.SetTooltip("Extends colors into transparent pixels to avoid dark filtering seams. Alpha coverage stays unchanged.");
        }
        ImGui.DragFloat("AO reach (0 = automatic)", ref occlusion, 0.01f, 0f, 100000f, "%.3f");
        var maps = settings.Maps;
        if (ImGui.Button("PBR decal preset"))
        {
            maps = BakeMaps.BaseColor | BakeMaps.Normal | BakeMaps.Orm | BakeMaps.Height;
        }
        ImGui.SameLine();
        if (ImGui.Button("Sprite preset"))
        {
            maps = BakeMaps.Sprite;
        }
        foreach (var choice in BakeChoices)
        {
            // `HasFlag` is true only when all of the choice's bits are set.
            var selected = maps.HasFlag(choice.Maps);
            if (ImGui.Checkbox(choice.Label, ref selected))
            {
                maps = selected ? maps | choice.Maps : maps & ~choice.Maps;
            }
        }
        ImGui.Checkbox("Replace existing images", ref overwrite);
        // Written back every frame with limits applied. Width and height stay within 16..4096, so
        // 5000 becomes 4096. A non-finite margin becomes 5, and a non-finite AO reach becomes 0.
        _bakeSettings = settings with
        {
            Axis = (BakeAxis)axis,
            EntireScene = source == 1,
            Width = Math.Clamp(width, 16, 4096),
            Height = Math.Clamp(height, 16, 4096),
            Margin = float.IsFinite(margin) ? Math.Clamp(margin, 0f, 40f) : 5f,
            SamplesPerAxis = sampleChoice == 2 ? 4 : sampleChoice == 1 ? 2 : 1,
            EdgePadding = Math.Clamp(edgePadding, 0, 16),
            DirectXNormals = directX == 1,
            OcclusionDistance = float.IsFinite(occlusion) ? Math.Max(0f, occlusion) : 0f,
            Maps = maps,
            Overwrite = overwrite
        };
        ImGui.Separator();
        if (ImGui.Button("Frame in viewport"))
        {
            FrameBakeView();
        }
        ImGui.SameLine();
        ImGui.BeginDisabled(maps == BakeMaps.None);
        // The license is checked only when the button was clicked, because `&&` skips it
        // otherwise.
        if (ImGui.Button("Bake images...") && Licensed("Baking textures"))
        {
            // The chosen output path is handed to `StartBake`. `TryAction` handles anything it
            // throws, such as a bake already running.
            TryAction(() => _session.PickBakeOutput(StartBake));
        }
        ImGui.EndDisabled();
        ImGui.EndDisabled();
        // `busy` was read before the settings were drawn, so a bake started this frame shows its
        // progress from the next frame.
        if (busy)
        {
            ImGui.ProgressBar(_bakeProgress, new Vector2(-1f, 0f), $"Baking: {_bakeProgress:P0}");
            if (ImGui.Button("Cancel bake"))
            {
                CancelBake();
            }
        }
        ImGui.TextWrapped("Bakes the current pose with an orthographic camera and transparent background. Choose a .json name; the PNG images and camera information are saved beside it.");
        if (_bakeMessage.Length > 0)
        {
            ImGui.TextWrapped(_bakeMessage);
        }
        ImGui.End();
    }
}
