using System;
using System.IO;
using System.Numerics;

namespace BradeZo.UiInterop;

/// <summary>
/// A read-only copy of everything the native sidebar draws. Native code makes this
/// atomically, renders it without retaining references to editable state, then hands
/// changes back as commands.
/// </summary>
public sealed record EditorFrame
{
    // This document is an immutable snapshot. Native code may retain it for the
    // current frame, but editing always creates a new document instead of mutating
    // one that might be read from another thread.
    static T[] Copy<T>(T[] values) => values.Length == 0 ? values : (T[])values.Clone();

    /// <summary>
    /// Replaces only the session fields and returns a new frame. Every array the frame can edit is
    /// re-copied, so the result shares no writable array with this frame. Empty arrays are reused
    /// because a zero-length array has no elements to change.
    /// </summary>
    public EditorFrame WithSessionState(string documentPath, string documentState,
        string status, string diagnostic, bool canUndo, bool canRedo, bool canPaste,
        bool canGroupChildren)
    {
        // A with expression copies only the top level, so nested records are rebuilt with their
        // own copied arrays. A null Dolly, Material or Sweep stays null.
        // Sweep.Sections is jagged: ConvertAll copies the outer array, and Copy copies each inner
        // array, so no section row is shared either.
        return this with
        {
            DocumentPath = documentPath,
            DocumentName = string.IsNullOrEmpty(documentPath)
                ? "Untitled" : Path.GetFileName(documentPath),
            DocumentState = documentState,
            Status = status,
            PreviewDiagnostic = diagnostic,
            CanUndo = canUndo,
            CanRedo = canRedo,
            CanPaste = canPaste,
            CanGroupChildren = canGroupChildren,
            Nodes = Copy(Nodes),
            Parameters = Copy(Parameters),
            CustomProfile = Copy(CustomProfile),
            Deformation = Copy(Deformation),
            SweepPreview = Copy(SweepPreview),
            SweepPreviewSegments = Copy(SweepPreviewSegments),
            KeyTimes = Copy(KeyTimes),
            Bones = Copy(Bones),
            SceneObjects = Copy(SceneObjects),
            ObjectValues = Copy(ObjectValues),
            Dolly = Dolly is null ? null : Dolly with
            {
                Points = Copy(Dolly.Points),
                Times = Copy(Dolly.Times),
                Holds = Copy(Dolly.Holds)
            },
            Material = Material is null ? null : Material with
            {
                Maps = Copy(Material.Maps)
            },
            Sweep = Sweep is null ? null : Sweep with
            {
                Profile = Copy(Sweep.Profile),
                Path = Copy(Sweep.Path),
                PointScales = Copy(Sweep.PointScales),
                Twists = Copy(Sweep.Twists),
                Sections = Array.ConvertAll(Sweep.Sections, Copy)
            }
        };
    }

    /// <summary>
    /// DocumentName is derived from the path and not passed in: a null or empty path gives
    /// "Untitled", and "models/chair.pm" gives "chair.pm".
    /// </summary>
    public string DocumentName { get; init; } = "Untitled";
    public string DocumentPath { get; init; } = "";
    public string DocumentState { get; init; } = "";
    public string Status { get; init; } = "";
    public string PreviewDiagnostic { get; init; } = "";
    public EditorNode[] Nodes { get; init; } = Array.Empty<EditorNode>();
    public int OutlinerResultCount { get; init; }
    public int TotalNodeCount { get; init; }
    public bool CanPaste { get; init; }
    /// <summary>
    /// This holds the same reference across with copies, so it can tell whether two frames show the
    /// same scene. Each default-constructed frame gets its own distinct object.
    /// </summary>
    public object SceneIdentity { get; init; } = new();
    public Guid Revision { get; init; }

    public Guid SelectionId { get; init; }
    public string SelectionName { get; init; } = "Nothing selected";
    public string PrimitiveName { get; init; } = "";
    public bool CanEdit { get; init; }
    public bool CanManipulate { get; init; }
    public bool IsSphere { get; init; }
    public bool CanUndo { get; init; }
    public bool CanRedo { get; init; }
    public Vector3 Position { get; init; }
    public Vector3 Rotation { get; init; }
    /// <summary>
    /// This defaults to one, so a frame with no selection does not describe a zero-scale transform.
    /// </summary>
    public Vector3 Scale { get; init; } = Vector3.One;
    public Vector3 Pivot { get; init; }
    public Vector3 Shear { get; init; }
    public float Radius { get; init; }
    public EditorParameter[] Parameters { get; init; } = Array.Empty<EditorParameter>();
    public float[] CustomProfile { get; init; } = Array.Empty<float>();
    public bool CustomRevolved { get; init; }
    public EditorSweep? Sweep { get; init; }
    public EditorText? Text { get; init; }
    // The extruded outline of the selected text primitive: a flat array of
    // line-segment endpoints (every two is one segment, world space) and, aligned with
    // that array, the input index of the source edge each segment came from.
    public Vector3[] SweepPreview { get; init; } = Array.Empty<Vector3>();
    /// <summary>
    /// There is one entry per segment, not per endpoint: six SweepPreview points form three
    /// segments and so need three indices here.
    /// </summary>
    public int[] SweepPreviewSegments { get; init; } = Array.Empty<int>();
    public bool CanResetPrimitive { get; init; }
    public bool IsPrimitive { get; init; }
    public bool IsCsg { get; init; }
    public bool IsGroup { get; init; }
    public bool CanConvertToCsg { get; init; }
    public bool MakesSurface { get; init; } = true;
    public bool CanGroupChildren { get; init; }
    public bool CanEditParentOperation { get; init; }
    public string CompositionHint { get; init; } = "";
    public int ParentOperation { get; init; }
    public float ParentBlendRadius { get; init; }
    public int OperandOperation { get; init; }
    public float OperandBlendRadius { get; init; }
    public int ParentBlendShape { get; init; }
    /// <summary>
    /// Blend steps default to 4 for both parent and operand. Shape and operation default to 0.
    /// </summary>
    public int ParentBlendSteps { get; init; } = 4;
    public int OperandBlendShape { get; init; }
    public int OperandBlendSteps { get; init; } = 4;
    // Per-edge softness weights of the parent's ridge, in [0, 1]: what fraction of the
    // global blend width each face gets. 1 is the smooth result; lower keeps that
    // much more of the crisp surface on that face of the pair.
    public float ParentEdgeSoftness { get; init; }
    /// <summary>
    /// This uses the same [0, 1] per-face weighting as ParentEdgeSoftness, applied to the operand's
    /// ridge.
    /// </summary>
    public float OperandEdgeSoftness { get; init; }
    /// <summary>
    /// Material blend modes default to 1, not 0, for both parent and operand.
    /// </summary>
    public int ParentMaterialBlend { get; init; } = 1;
    public float ParentMaterialWidth { get; init; }
    public int OperandMaterialBlend { get; init; } = 1;
    public float OperandMaterialWidth { get; init; }
    public float SurfaceOffset { get; init; }
    // Encoded SurfaceMode: 0 both-sides, 1 removal, 2 positive, 3 negative.
    public int SurfaceMode { get; init; }
    // 0 disables onion shelling.
    public int OnionLayerCount { get; init; } = 1;
    /// <summary>
    /// This is only meaningful when OnionLayerCount is above 0. The default frame has one layer
    /// spaced 0.3 apart.
    /// </summary>
    public float OnionLayerSpacing { get; init; } = 0.3f;
    public Vector3 Elongation { get; init; }
    // The printer extruder, 0 to 7, that prints the selected shape.
    public int Extruder { get; init; }
    public float Time { get; init; }
    public bool Playing { get; init; }
    public bool PoseMode { get; init; }
    /// <summary>
    /// The timeline defaults to 5 seconds at 24 fps with looping on, so 120 frames.
    /// </summary>
    public float TimelineLength { get; init; } = 5f;
    public int TimelineFps { get; init; } = 24;
    public bool TimelineLoop { get; init; } = true;
    public float[] KeyTimes { get; init; } = Array.Empty<float>();
    public bool ClipDriven { get; init; }
    public EditorBone[] Bones { get; init; } = Array.Empty<EditorBone>();
    public bool IsBone { get; init; }
    public float BoneLength { get; init; } = 1f;
    public Guid IkTarget { get; init; }
    /// <summary>
    /// This is the number of bones the IK solve spans, 2 by default. IkTarget is an empty Guid when
    /// nothing is targeted.
    /// </summary>
    public int IkChain { get; init; } = 2;
    public EditorRig Rig { get; init; } = new();

    public bool IsMesh { get; init; }
    // The asset's source path, shown beneath its name. Empty for instances.
    public string MeshSource { get; init; } = "";
    public string MeshSummary { get; init; } = "";
    public EditorMeshSlot[] MeshSlots { get; init; } = Array.Empty<EditorMeshSlot>();
    // The selected mesh instance's smoothing-group threshold; any asset-wide value is
    // in MeshSlots[0].SmoothAngle.
    public float MeshSmoothAngle { get; init; }
    public EditorClip[] MeshClips { get; init; } = Array.Empty<EditorClip>();
    public EditorStrip[] MeshStrips { get; init; } = Array.Empty<EditorStrip>();
    public EditorCharacter[] Characters { get; init; } = Array.Empty<EditorCharacter>();
    public EditorSceneObject[] SceneObjects { get; init; } = Array.Empty<EditorSceneObject>();
    public bool IsLight { get; init; }
    public bool IsCamera { get; init; }
    public float[] ObjectValues { get; init; } = Array.Empty<float>();
    public EditorDolly? Dolly { get; init; }
    // The parent's world transform of the selection; identity for a root.
    public Matrix4x4 ParentWorld { get; init; } = Matrix4x4.Identity;
    public Guid SkinRoot { get; init; }
    public float SkinSharpness { get; init; } = 4f;
    public int SkinDepth { get; init; }
    public EditorMaterial? Material { get; init; }
    public float[] Deformation { get; init; } = Array.Empty<float>();
    public bool CanElongate { get; init; }
    /// <summary>
    /// World is the selection's own world transform, and ParentWorld is its parent's. Both are
    /// identity by default, which matches a root at the origin.
    /// </summary>
    public Matrix4x4 World { get; init; } = Matrix4x4.Identity;
}
