/*
 * Immutable row describing one tree node for the editor: its id, name, kind, depth, parent,
 * visibility and which edits it allows.
 */
namespace BradeZo.UiInterop;

public sealed record EditorNode(Guid Id, string Name, string Kind, int Depth)
{
    /// <summary>
    /// Left unset, this is Guid.Empty.
    /// </summary>
    public Guid ParentId { get; init; }

    public bool HasChildren { get; init; }

    /// <summary>
    /// Both visibility flags default to true, while every Can flag defaults to false, so a node
    /// built without setting them reports no allowed edits.
    /// </summary>
    public bool IsVisible { get; init; } = true;

    public bool EffectiveVisible { get; init; } = true;

    public bool CanMutate { get; init; }

    public bool CanMoveUp { get; init; }

    public bool CanMoveDown { get; init; }

    public bool CanMoveToRoot { get; init; }

    public bool CanRename { get; init; }

    public bool CanPasteInto { get; init; }

    public string Detail { get; init; } = "";
}
