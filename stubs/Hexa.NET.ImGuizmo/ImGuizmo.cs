// A stand-in for the Hexa.NET.ImGuizmo package, written from this project's calls: the gizmo
// keeps the ImGui context it is given and whether it is enabled. It draws nothing.
using System;
using Hexa.NET.ImGui;

namespace Hexa.NET.ImGuizmo;

[Flags]
public enum ImGuizmoOperation
{
    Translate = 1,
    Rotate = 2,
    Scale = 4,
}

public enum ImGuizmoMode
{
    Local,
    World,
}

public static class ImGuizmo
{
    internal static ImGuiContextPtr Context { get; private set; }
    internal static bool Enabled { get; private set; } = true;

    public static void SetImGuiContext(ImGuiContextPtr ctx) => Context = ctx;

    public static void Enable(bool enable) => Enabled = enable;

    public static void SetOrthographic(bool isOrthographic) { }

    public static void SetDrawlist(ImDrawListPtr drawlist) { }

    public static void SetRect(float x, float y, float width, float height) { }

    /// <summary>Nothing is grabbed here: the matrix is left as it is.</summary>
    public static unsafe bool Manipulate(float* view, float* projection, ImGuizmoOperation operation, ImGuizmoMode mode,
        float* matrix, float* deltaMatrix, float* snap) => false;

    public static bool IsUsing() => false;
}
