using System;
using System.Numerics;
using System.Threading;
using System.Threading.Tasks;

namespace BradeZo.UiInterop;

/// <summary>
/// A session with the editor: reading the scene and applying edits to it. Members with a body
/// are optional features that a session may leave unsupported.
/// </summary>
public interface IEditorSession
{
    /// <summary>
    /// Reads the scene as the editor shows it. The filter is optional, and the parameter defaults
    /// to an empty string when callers leave it out.
    /// </summary>
    EditorFrame Read(string filter = "");
    /// <summary>
    /// Returns the bounds of the selection, or of the whole scene when entireScene is set. The bake
    /// bounds default forwards here, so sessions without bake support frame and bake the same
    /// region.
    /// </summary>
    EditorBounds GetFramingBounds(bool entireScene);
    /// <summary>
    /// Returns whether an edit could be opened. Callers should check the result before issuing
    /// setters.
    /// </summary>
    bool BeginEdit();
    void CommitEdit();
    void CancelEdit();
    void SetPosition(Vector3 value);
    void SetRotation(Vector3 value);
    void SetScale(Vector3 value);
    void SetRadius(float value);
    /// <summary>One parameter of a primitive, by index.</summary>
    void SetPrimitiveParameter(int index, float value);
    void ResetPrimitiveParameters();
    void SetPivot(Vector3 value);
    void SetParentOperation(int operation);
    void SetParentBlendRadius(float value);
    void SetOperandOperation(int operation);
    void SetOperandBlendRadius(float value);
    void SetSurfaceOffset(float value);
    void SetSurfaceMode(int value);
    void SetOnionLayerCount(int value);
    void SetOnionLayerSpacing(float value);
    void SetElongation(Vector3 value);
    void ConvertGroupToCsg();
    void Rename(string name);
    void SetNodeVisibility(Guid id, bool visible);
    void NodeCommand(Guid id, string command);
    void CreateChild(Guid parentId, string kind);
    void ReparentNode(Guid sourceId, Guid parentId, bool preserveWorld);
    /// <summary>
    /// Returns a bool, unlike the other setters, so callers can tell whether the matrix was taken.
    /// </summary>
    bool SetWorldMatrix(Matrix4x4 value);
    void Select(Guid id);
    void Command(string name);
    void ExportMesh(EditorMeshExport options);
    void ReportError(string message);

    /// <summary>The path a sweep will actually follow; by default the one given.</summary>
    Vector3[] SampleSweepPath(Vector3[] path, float strength)
        => path;

    /// <summary>Swaps the selected primitive for a swept solid under <paramref name="parentId"/>,
    /// in <paramref name="replaceId"/>'s place, as one undoable edit.</summary>
    void BuildSweep(EditorSweep sweep, Guid parentId, Guid replaceId)
        => throw new NotSupportedException("Sweeps are unavailable in this session.");

    /// <summary>Moves one control point of the sweep's path.</summary>
    void SetSweepPoint(int index, Vector3 value)
        => throw new NotSupportedException();

    /// <summary>Places a new control point on the sweep's path at <paramref name="index"/>.</summary>
    void InsertSweepPoint(int index, Vector3 value)
        => throw new NotSupportedException();

    /// <summary>Removes one control point of the sweep's path.</summary>
    void RemoveSweepPoint(int index)
        => throw new NotSupportedException();

    /// <summary>How wide the sweep is at one control point.</summary>
    void SetSweepPointScale(int index, float value)
        => throw new NotSupportedException();

    /// <summary>How far the sweep is turned about its path at one control point, in degrees.</summary>
    void SetSweepPointTwist(int index, float degrees)
        => throw new NotSupportedException();

    /// <summary>
    /// Has no default body, so a session that doesn't override it throws NotSupportedException,
    /// like every sweep member except SampleSweepPath.
    /// </summary>
    void SetSweepStrength(float value)
        => throw new NotSupportedException();

    /// <summary>
    /// Sets the profile of one section of the sweep, by index.
    /// </summary>
    void SetSweepSection(int index, float[] profile)
        => throw new NotSupportedException();

    /// <summary>
    /// Sets the inner profile. With SetSweepWall it describes a hollow sweep.
    /// </summary>
    void SetSweepInner(float[] profile)
        => throw new NotSupportedException();

    /// <summary>
    /// Sets the wall thickness of the sweep.
    /// </summary>
    void SetSweepWall(float thickness)
        => throw new NotSupportedException();

    /// <summary>Typesets the selected text node as one undoable edit.</summary>
    void SetText(EditorText text)
        => throw new NotSupportedException();

    /// <summary>Every installed font, by family name.</summary>
    string[] ListFonts()
        => Array.Empty<string>();

    /// <summary>The profile <paramref name="parameters"/> describe; by default the parameters
    /// themselves.</summary>
    float[] SampleCustomProfile(float[] parameters, bool revolve)
        => parameters;

    /// <summary>Makes a custom profile node under <paramref name="parentId"/> in place of
    /// <paramref name="replaceId"/>, as one undoable edit.</summary>
    void BuildCustomProfile(float[] parameters, bool revolve, Guid parentId, Guid replaceId)
        => throw new NotSupportedException("Custom profiles are unavailable in this session.");

    /// <summary>The bounds a bake works on: the selection's, or the whole scene's.</summary>
    EditorBounds GetBakeBounds(bool entireScene)
        => GetFramingBounds(entireScene);

    /// <summary>Opens the save dialogue for a bake's output; <paramref name="chosen"/> is called
    /// with the chosen manifest path, or not at all when the dialogue is cancelled.</summary>
    void PickBakeOutput(Action<string> chosen)
        => throw new NotSupportedException("Baking is unavailable in this session.");

    /// <summary>Bakes in the background, reporting through <paramref name="progress"/>.</summary>
    Task<BakeResult> BakeAsync(BakeSettings settings, string manifestPath,
        Action<float> progress, CancellationToken cancellation)
        => throw new NotSupportedException("Baking is unavailable in this session.");

    /// <summary>The selected model's own bounds in the model's frame.</summary>
    EditorBounds GetLocalBounds()
        => null;

    /// <summary>The nearest surface along the given ray in the scene.</summary>
    EditorSurfaceHit TraceSurface(Vector3 origin, Vector3 direction)
        => new EditorSurfaceHit(false, Vector3.Zero);

    /// <summary>
    /// Sets shear on the selected model. Unsupported by default.
    /// </summary>
    void SetShear(Vector3 value)
        => throw new NotSupportedException();

    /// <summary>Every deformation value of the selected model, applied as one edit.</summary>
    void SetDeformation(float[] values)
        => throw new NotSupportedException();

    /// <summary>
    /// Takes an integer selection. Unsupported by default.
    /// </summary>
    void SetExtruder(int value)
        => throw new NotSupportedException();

    /// <summary>
    /// Moves the playhead, in seconds.
    /// </summary>
    void SetAnimationTime(float seconds)
        => throw new NotSupportedException();

    /// <summary>
    /// Starts or stops playback.
    /// </summary>
    void SetPlaying(bool playing)
        => throw new NotSupportedException();

    /// <summary>The selected clip's length in seconds, its frame rate and whether it loops.</summary>
    void SetTimeline(float length, int framesPerSecond, bool loop)
        => throw new NotSupportedException();

    /// <summary>Keys the current pose at the current time.</summary>
    void SetKey()
        => throw new NotSupportedException();

    /// <summary>Removes the key at the current time.</summary>
    void DeleteKey()
        => throw new NotSupportedException();

    /// <summary>Removes every key of the clip.</summary>
    void ClearKeys()
        => throw new NotSupportedException();

    /// <summary>Rewrites the selected clip from its current pose at the playhead.</summary>
    void KeyClipPose()
        => throw new NotSupportedException();

    /// <summary>The selected bone's length, IK target and IK chain.</summary>
    void SetBone(float length, Guid ikTarget, int ikChain)
        => throw new NotSupportedException();

    /// <summary>The selected model's skin: its root bone and sharpness.</summary>
    void SetSkin(Guid rootBone, float sharpness)
        => throw new NotSupportedException();

    /// <summary>Hands the selected model's <see cref="EditorRig">rig</see> to the kernel.</summary>
    void SetRig(EditorRig rig)
        => throw new NotSupportedException();

    /// <summary>How many bones each joint of the selected model's skin blends.</summary>
    void SetSkinDepth(int depth)
        => throw new NotSupportedException();

    /// <summary>Imports a model file as a node of its own.</summary>
    void ImportModel(string path)
        => throw new NotSupportedException();

    /// <summary>Imports <paramref name="path"/>'s clips onto the selection's skeleton.</summary>
    void ImportAnimation(string path)
        => throw new NotSupportedException();

    /// <summary>Renames a clip.</summary>
    void RenameClip(int clip, string name)
        => throw new NotSupportedException();

    /// <summary>Deletes a clip.</summary>
    void RemoveClip(int clip)
        => throw new NotSupportedException();

    /// <summary>Adds a strip of a clip at <paramref name="start"/>.</summary>
    void AddStrip(int clip, float start)
        => throw new NotSupportedException();

    /// <summary>Replaces a strip as one undoable edit.</summary>
    void SetStrip(int strip, EditorStrip value)
        => throw new NotSupportedException();

    /// <summary>Removes a strip.</summary>
    void RemoveStrip(int strip)
        => throw new NotSupportedException();

    /// <summary>Changes one of the selected model's material slots.</summary>
    void SetMeshMaterial(int slot, EditorMaterial material)
        => throw new NotSupportedException();

    /// <summary>Puts a material slot back to the model's own defaults.</summary>
    void ResetMeshMaterial(int slot)
        => throw new NotSupportedException();

    /// <summary>Sets the selected model's smoothing angle, in degrees.</summary>
    void SetMeshSmoothing(float angle)
        => throw new NotSupportedException();

    /// <summary>Applies a material asset to a mesh's <paramref name="slot"/>.</summary>
    void ApplyMeshMaterial(string materialPath, Guid meshId, int slot)
        => throw new NotSupportedException();

    /// <summary>Applies a material asset to the first node the ray hits.</summary>
    void ApplyMaterialAt(string materialPath, Vector3 origin, Vector3 direction)
        => throw new NotSupportedException();

    /// <summary>
    /// Sets several values in one call, in an order the implementing session decides. Unsupported
    /// by default.
    /// </summary>
    void SetObjectValues(float[] values)
        => throw new NotSupportedException();

    /// <summary>A selected dolly's values.</summary>
    void SetDolly(EditorDolly dolly)
        => throw new NotSupportedException();

    /// <summary>Picks between showing a model's own pose and posing it.</summary>
    void SetPoseMode(bool posing)
        => throw new NotSupportedException();

    /// <summary>A selected mesh node's material, as one undoable edit.</summary>
    void SetMaterial(EditorMaterial material)
        => throw new NotSupportedException();

    /// <summary>Opens a file dialogue for a material slot's texture.</summary>
    void BrowseMaterialTexture(int slot)
        => throw new NotSupportedException();

    /// <summary>The material blend toward the parent: its mode and width.</summary>
    void SetParentMaterialBlend(int mode, float width)
        => throw new NotSupportedException();

    /// <summary>The same for the operand's material blend.</summary>
    void SetOperandMaterialBlend(int mode, float width)
        => throw new NotSupportedException();

    /// <summary>The shape of the blend at the parent.</summary>
    void SetParentBlendShape(int shape)
        => throw new NotSupportedException();

    /// <summary>
    /// Sets the step count of the parent blend. It pairs with SetParentBlendShape.
    /// </summary>
    void SetParentBlendSteps(int value)
        => throw new NotSupportedException();

    /// <summary>
    /// Sets the operand's counterpart of SetParentBlendShape.
    /// </summary>
    void SetOperandBlendShape(int shape)
        => throw new NotSupportedException();

    /// <summary>
    /// Sets the operand's counterpart of SetParentBlendSteps.
    /// </summary>
    void SetOperandBlendSteps(int value)
        => throw new NotSupportedException();

    /// <summary>
    /// Sets the edge softness toward the parent.
    /// </summary>
    void SetParentEdgeSoftness(float value)
        => throw new NotSupportedException();

    /// <summary>
    /// Sets the edge softness toward the operand.
    /// </summary>
    void SetOperandEdgeSoftness(float value)
        => throw new NotSupportedException();

    /// <summary>
    /// Is the inverse of ConvertGroupToCsg. Unlike that method it is optional and throws unless
    /// overridden.
    /// </summary>
    void ConvertCsgToGroup()
        => throw new NotSupportedException();

    /// <summary>
    /// Defaults to reading false and throwing on write. Callers that set it must be ready for
    /// NotSupportedException even when reading it succeeded.
    /// </summary>
    bool ParentOnly
    {
        get => false;
        // Throws with a message, unlike the bare sweep throws, so the text can be shown to the
        // user.
        set => throw new NotSupportedException("Editing a parent alone is unavailable in this session.");
    }

    /// <summary>The user's own assets in <paramref name="userFolder"/>.</summary>
    EditorAssetList ListAssets(string userFolder)
        => new(userFolder, "", Array.Empty<EditorAsset>());

    /// <summary>Decodes an image file to pixels. Null when it can't be read as an image.</summary>
    EditorImage ReadAssetImage(string path)
        => null;

    /// <summary>Saves a scene node and what is under it as the named prefab in
    /// <paramref name="folder"/>.</summary>
    void SavePrefab(Guid nodeId, string folder, string name)
        => throw new NotSupportedException("Prefabs are unavailable in this session.");

    /// <summary>Places the prefab at <paramref name="path"/> in the scene, under the given
    /// parent.</summary>
    void PlacePrefab(string path, Guid parentId, Vector3? worldPoint)
        => throw new NotSupportedException("Prefabs are unavailable in this session.");

    /// <summary>Renames a prefab, asset or material file.</summary>
    void RenameAsset(string path, string name)
        => throw new NotSupportedException("Prefabs are unavailable in this session.");

    /// <summary>Deletes the prefab, asset or material file at <paramref name="path"/>.</summary>
    void DeleteAsset(string path)
        => throw new NotSupportedException("Prefabs are unavailable in this session.");

    /// <summary>Reveals the asset at <paramref name="path"/>.</summary>
    void RevealAsset(string path)
        => throw new NotSupportedException("Prefabs are unavailable in this session.");

    /// <summary>Reads the material asset at <paramref name="path"/>.</summary>
    EditorMaterial ReadMaterialAsset(string path)
        => throw new NotSupportedException("Materials are unavailable in this session.");

    /// <summary>Saves a material asset as a new file under <paramref name="folder"/>, or as a
    /// rewrite of the one at <paramref name="replacePath"/>.</summary>
    void SaveMaterialAsset(string folder, string name, EditorMaterial material, string replacePath)
        => throw new NotSupportedException("Materials are unavailable in this session.");

    /// <summary>Saves a node's material as a new asset in <paramref name="folder"/>.</summary>
    void SaveNodeMaterial(Guid nodeId, string folder, string name)
        => throw new NotSupportedException("Materials are unavailable in this session.");

    /// <summary>Applies a material asset to a node.</summary>
    void ApplyMaterial(string path, Guid nodeId)
        => throw new NotSupportedException("Materials are unavailable in this session.");

    /// <summary>One test render of the given material. Null when nothing could be rendered.</summary>
    EditorImage RenderMaterialPreview(EditorMaterial material, int size)
        => null;

    /// <summary>Starts a character draft from a rigged model.</summary>
    EditorCharacterDraft NewCharacterDraft(string modelPath)
        => throw new NotSupportedException("Characters are unavailable in this session.");

    /// <summary>Reads an animation file's clips and adds them to the draft.</summary>
    EditorCharacterDraft AddCharacterAnimation(EditorCharacterDraft draft, string path)
        => throw new NotSupportedException("Characters are unavailable in this session.");

    /// <summary>Validates the draft and measures its size.</summary>
    EditorCharacterInfo InspectCharacter(EditorCharacterDraft draft)
        => throw new NotSupportedException("Characters are unavailable in this session.");

    /// <summary>One test render of the draft's model posed at <paramref name="clip"/>'s
    /// <paramref name="time"/>. Null when nothing could be rendered.</summary>
    EditorImage RenderCharacterPreview(EditorCharacterDraft draft, int clip, float time, int size)
        => null;

    /// <summary>Saves a character under <paramref name="folder"/>, or as a rewrite of the one at
    /// <paramref name="replacePath"/>.</summary>
    void SaveCharacterAsset(string folder, EditorCharacterDraft draft, string replacePath)
        => throw new NotSupportedException("Characters are unavailable in this session.");

    /// <summary>Reads a character asset back into a draft.</summary>
    EditorCharacterDraft ReadCharacterAsset(string path)
        => throw new NotSupportedException("Characters are unavailable in this session.");

    /// <summary>Lifts a mesh node's skeleton and skinning into a character draft.</summary>
    EditorCharacterDraft CharacterFromMesh(Guid nodeId)
        => throw new NotSupportedException("Characters are unavailable in this session.");

    /// <summary>Picks one 3D model file.</summary>
    void PickModelFile(Action<string> chosen)
        => throw new NotSupportedException("Choosing a file is unavailable in this session.");

    /// <summary>Picks one animation file.</summary>
    void PickAnimationFile(Action<string> chosen)
        => throw new NotSupportedException("Choosing a file is unavailable in this session.");

    /// <summary>Picks one image file to use as a texture.</summary>
    void PickTexture(Action<string> chosen)
        => throw new NotSupportedException("Choosing a file is unavailable in this session.");

    /// <summary>The primitive the ray hits first, or an empty id.</summary>
    Guid TracePrimitive(Vector3 origin, Vector3 direction)
        => Guid.Empty;

    /// <summary>The licence's status as the credit shows it.</summary>
    EditorLicense ReadLicense()
        => new(true, "Active", "", "");

    /// <summary>Activates this device with a licence key, or returns why it did not become
    /// active.</summary>
    Task<string> ActivateLicenseAsync(string key)
        => Task.FromResult("Licensing is unavailable in this session.");

    /// <summary>Confirms the stored key is still valid, or returns why it isn't.</summary>
    Task<string> CheckLicenseAsync()
        => Task.FromResult("Licensing is unavailable in this session.");

    /// <summary>Frees this device's activation.</summary>
    Task<string> DeactivateLicenseAsync()
        => Task.FromResult("Licensing is unavailable in this session.");

    /// <summary>Opens the product's purchase page.</summary>
    void OpenPurchasePage()
    {
    }

    /// <summary>Picks the assets folder, starting at <paramref name="current"/>.</summary>
    void PickAssetFolder(string current, Action<string> chosen)
        => throw new NotSupportedException("Choosing a folder is unavailable in this session.");

    /// <summary>Slices the mesh into toolpaths.</summary>
    EditorSliceResult Slice(EditorSliceSettings settings)
        => throw new NotSupportedException("Slicing is unavailable in this session.");

    /// <summary>Writes the G-code <see cref="Slice"/> made.</summary>
    void ExportGcode()
        => throw new NotSupportedException("Slicing is unavailable in this session.");

    /// <summary>Asks where a render is to be written; <paramref name="chosen"/> gets the path, or
    /// is not called when the dialog is cancelled.</summary>
    void PickRenderOutput(bool video, Action<string> chosen)
        => throw new NotSupportedException("Rendering to a file is unavailable in this session.");

    /// <summary>Asks for an environment image for a render; <paramref name="chosen"/> gets the
    /// path, or is not called when the dialog is cancelled.</summary>
    void PickRenderEnvironment(Action<string> chosen)
        => throw new NotSupportedException("Choosing a file is unavailable in this session.");
}
