/*
 * Immutable records holding editor display data: a character carries clip and strip arrays, a mesh
 * slot carries a material, and a bone carries head and tail positions.
 */
using System.Numerics;

namespace BradeZo.UiInterop;

public sealed record EditorClip(
    string Name,
    string Source,
    float Duration,
    int Matched,
    string Problem);

/// <summary>
/// Optional parameters let a strip be built from clip, start and length alone, taking speed 1 and
/// zero trim.
/// </summary>
public sealed record EditorStrip(
    int Clip,
    float Start,
    float Length,
    float Trim = 0,
    float Speed = 1,
    bool Repeats = false,
    bool InPlace = false);

public sealed record EditorCharacter(
    Guid Id,
    string Name,
    EditorClip[] Clips,
    EditorStrip[] Strips);

public sealed record EditorMeshSlot(
    int Index,
    string Name,
    EditorMaterial Material,
    bool Changed);

public sealed record EditorBone(
    Guid Id,
    Vector3 Head,
    Vector3 Tail,
    bool Selected,
    bool HasIk)
{
    /// <summary>
    /// Target values sit outside the constructor, so they need an object initializer; otherwise
    /// they stay empty, zero and false.
    /// </summary>
    public Guid TargetId { get; init; }
    public Vector3 Target { get; init; }
    public bool TargetSelected { get; init; }
}
