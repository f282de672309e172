namespace BradeZo.UiInterop;

/// <summary>Axis direction used when baking.</summary>
public enum BakeAxis
{
    /// <summary>
    /// Values run 0 to 5 in positive and negative pairs, so value / 2 gives the axis.
    /// </summary>
    PositiveX, NegativeX, PositiveY, NegativeY, PositiveZ, NegativeZ,
}
