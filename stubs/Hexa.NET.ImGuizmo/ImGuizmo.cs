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

public static class ImGuizmo
{
    internal static ImGuiContextPtr Context { get; private set; }
    internal static bool Enabled { get; private set; } = true;

    public static void SetImGuiContext(ImGuiContextPtr ctx) => Context = ctx;

    public static void Enable(bool enable) => Enabled = enable;
}
