/*
 * Describes one indexed numeric parameter with its label, current value, range and a drag speed
 * that defaults to 0.01.
 */
namespace BradeZo.UiInterop;

public sealed record EditorParameter(
    int Index,
    string Label,
    float Value,
    float Minimum,
    float Maximum,
    float Speed = 0.01f);
