/*
 * Immutable records holding character info and drafts built from mesh slots, clips and materials.
 */
namespace BradeZo.UiInterop;

public sealed record EditorCharacterInfo(
    string Summary,
    string Problem,
    EditorMeshSlot[] Slots,
    EditorClip[] Clips);

/// <summary>
/// Record equality compares these arrays by reference, not contents.
/// </summary>
public sealed record EditorCharacterDraft(
    string Name,
    string Model,
    EditorClip[] Clips,
    EditorMaterial[] Materials,
    float SmoothAngle);
