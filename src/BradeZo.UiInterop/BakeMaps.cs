/*
 * Bit flags that can be combined to request several maps in one value, checked with bitwise tests.
 */
using System;

namespace BradeZo.UiInterop;

/// <summary>Which maps to bake.</summary>
[Flags]
public enum BakeMaps
{
    None         = 0,
    BaseColor    = 1 << 0,
    Normal       = 1 << 1,
    Orm          = 1 << 2,
    Height       = 1 << 3,
    Emission     = 1 << 4,
    Sprite       = 1 << 5,
    Occlusion    = 1 << 6,
    Roughness    = 1 << 7,
    Metallic     = 1 << 8,
    /// <summary>
    /// Sets all nine single bits, 0 through 8, so its value is 511.
    /// </summary>
    All          = BaseColor | Normal | Orm | Height | Emission | Occlusion | Sprite | Roughness | Metallic,
}
