// A stand-in for the Hexa.NET.ImGui package, written from this project's calls (the package's
// native Dear ImGui cannot load here). A context keeps its input state, windows and popups, but
// nothing is laid out or drawn: widgets report no interaction and leave their values, and the
// draw data holds no command lists.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Numerics;
using System.Runtime.CompilerServices;

namespace Hexa.NET.ImGui;

[Flags] public enum ImGuiWindowFlags { None = 0, NoTitleBar = 1 << 0, NoResize = 1 << 1, NoMove = 1 << 2, NoCollapse = 1 << 5, AlwaysAutoResize = 1 << 6, NoSavedSettings = 1 << 8, NoBringToFrontOnFocus = 1 << 13 }
[Flags] public enum ImGuiChildFlags { None = 0, Borders = 1 }
[Flags] public enum ImGuiComboFlags { None = 0 }
[Flags] public enum ImGuiTreeNodeFlags { None = 0, DefaultOpen = 1 << 5 }
[Flags] public enum ImGuiColorEditFlags { None = 0, NoTooltip = 1 << 6 }
[Flags] public enum ImGuiSliderFlags { None = 0 }
[Flags] public enum ImGuiInputTextFlags { None = 0, EnterReturnsTrue = 1 << 5 }
[Flags] public enum ImGuiButtonFlags { None = 0 }
[Flags] public enum ImGuiSelectableFlags { None = 0 }
[Flags] public enum ImGuiHoveredFlags { None = 0, AnyWindow = 1 << 2, AllowWhenBlockedByActiveItem = 1 << 7, AllowWhenDisabled = 1 << 10 }
[Flags] public enum ImGuiPopupFlags { MouseButtonLeft = 0, AnyPopup = 1 << 10 }
[Flags] public enum ImGuiDragDropFlags { None = 0 }
[Flags] public enum ImGuiConfigFlags { None = 0 }
[Flags] public enum ImGuiTableFlags { None = 0 }
[Flags] public enum ImDrawFlags { None = 0 }
public enum ImGuiCond { None = 0, FirstUseEver = 4, Appearing = 8 }
public enum ImGuiCol { Text }
public enum ImGuiStyleVar { Alpha }
public enum ImGuiMouseButton { Left, Right }
public enum ImGuiMouseCursor { None = -1, Arrow, TextInput, ResizeAll, ResizeNs, ResizeEw, ResizeNesw, ResizeNwse, Hand, Wait, Progress, NotAllowed }
[Flags] public enum ImGuiBackendFlags { None = 0, RendererHasVtxOffset = 1 << 3, RendererHasTextures = 1 << 4 }
public enum ImTextureStatus { OK, Destroyed, WantCreate, WantUpdates, WantDestroy }

public enum ImGuiKey
{
    None = 0,
    Tab = 512, LeftArrow, RightArrow, UpArrow, DownArrow, PageUp, PageDown, Home, End, Insert, Delete, Backspace, Space, Enter, Escape,
    /// <summary>
    /// From _0 on, the numbers run straight on after Escape, so they differ from Dear ImGui's,
    /// which puts the modifier keys and others in between; only the names match.
    /// </summary>
    _0, _1, _2, _3, _4, _5, _6, _7, _8, _9,
    A, B, C, D, E, F, G, H, I, J, K, L, M, N, O, P, Q, R, S, T, U, V, W, X, Y, Z,
    Apostrophe, Comma, Minus, Period, Slash, Semicolon, Equal, LeftBracket, Backslash, RightBracket, GraveAccent,
    Keypad0, Keypad1, Keypad2, Keypad3, Keypad4, Keypad5, Keypad6, Keypad7, Keypad8, Keypad9,
    KeypadDecimal, KeypadDivide, KeypadMultiply, KeypadSubtract, KeypadAdd,
    ImGuiModCtrl = 1 << 12, ImGuiModShift = 1 << 13, ImGuiModAlt = 1 << 14,
}

public struct ImTextureID
{
    public ulong Handle;
    public ImTextureID(ulong handle) => Handle = handle;
}

public unsafe struct ImTextureData
{
    public ImTextureStatus Status;
    public ImTextureID TexID;
    public int Width;
    public int Height;
    public byte* Pixels;
    public int UnusedFrames;
}

/// <summary>A texture the renderer is asked to make, update or free; its pixels are RGBA.</summary>
public unsafe struct ImTextureDataPtr
{
    public ImTextureData* Handle;
    public ImTextureDataPtr(ImTextureData* handle) => Handle = handle;
    public ref ImTextureStatus Status => ref Handle->Status;
    public ref ImTextureID TexID => ref Handle->TexID;
    public ref int Width => ref Handle->Width;
    public ref int Height => ref Handle->Height;
    public ref int UnusedFrames => ref Handle->UnusedFrames;
    public void* GetPixels() => Handle->Pixels;
    public void SetTexID(ImTextureID texId) => Handle->TexID = texId;
    public void SetStatus(ImTextureStatus status) => Handle->Status = status;
}

public unsafe struct ImTextureRef
{
    public ImTextureData* TexData;
    public ImTextureID TexID;

    public ImTextureRef(ImTextureData* texData, ImTextureID texId)
    {
        TexData = texData;
        TexID = texId;
    }
}

public struct ImDrawVert
{
    public Vector2 Pos;
    public Vector2 Uv;
    public uint Col;
}

public unsafe struct ImVector<T> where T : unmanaged
{
    public int Size;
    public int Capacity;
    public T* Data;
    public ref T this[int index] => ref Data[index];
}

public unsafe struct ImDrawCmd
{
    public Vector4 ClipRect;
    public ImTextureRef TexRef;
    public uint VtxOffset;
    public uint IdxOffset;
    public uint ElemCount;
    public void* UserCallback;
}

public struct ImDrawList
{
    public ImVector<ImDrawCmd> CmdBuffer;
    public ImVector<ushort> IdxBuffer;
    public ImVector<ImDrawVert> VtxBuffer;
}

/// <summary>Shapes added here are dropped, so the list stays empty.</summary>
public unsafe struct ImDrawListPtr
{
    public ImDrawList* Handle;
    public ImDrawListPtr(ImDrawList* handle) => Handle = handle;
    public ref ImVector<ImDrawCmd> CmdBuffer => ref Handle->CmdBuffer;
    public ref ImVector<ushort> IdxBuffer => ref Handle->IdxBuffer;
    public ref ImVector<ImDrawVert> VtxBuffer => ref Handle->VtxBuffer;
    public void AddLine(Vector2 p1, Vector2 p2, uint col, float thickness = 1) { }
    public void AddRect(Vector2 pMin, Vector2 pMax, uint col, float rounding = 0, ImDrawFlags flags = ImDrawFlags.None, float thickness = 1) { }
    public void AddRectFilled(Vector2 pMin, Vector2 pMax, uint col, float rounding = 0, ImDrawFlags flags = ImDrawFlags.None) { }
    public void AddQuadFilled(Vector2 p1, Vector2 p2, Vector2 p3, Vector2 p4, uint col) { }
    public void AddCircleFilled(Vector2 center, float radius, uint col, int numSegments = 0) { }
    public void AddText(Vector2 pos, uint col, string text) { }
    public void PushClipRect(Vector2 clipRectMin, Vector2 clipRectMax, bool intersectWithCurrentClipRect = false) { }
    public void PopClipRect() { }
}

public unsafe struct ImDrawData
{
    /// <summary>The textures with a request for the renderer; null while there are none.</summary>
    public ImVector<ImTextureDataPtr>* Textures;
    public int CmdListsCount;
    public int TotalIdxCount;
    public int TotalVtxCount;
    public ImVector<ImDrawListPtr> CmdLists;
    public Vector2 DisplayPos;
    public Vector2 DisplaySize;
    public Vector2 FramebufferScale;
}

public unsafe struct ImDrawDataPtr
{
    public ImDrawData* Handle;
    public ImDrawDataPtr(ImDrawData* handle) => Handle = handle;
    public ref int CmdListsCount => ref Handle->CmdListsCount;
    public ref int TotalIdxCount => ref Handle->TotalIdxCount;
    public ref int TotalVtxCount => ref Handle->TotalVtxCount;
    public ref ImVector<ImDrawListPtr> CmdLists => ref Handle->CmdLists;
    public ref Vector2 DisplayPos => ref Handle->DisplayPos;
    public ref Vector2 DisplaySize => ref Handle->DisplaySize;
    public ref Vector2 FramebufferScale => ref Handle->FramebufferScale;
    public ref ImVector<ImTextureDataPtr>* Textures => ref Handle->Textures;
}

public struct ImGuiPayload
{
    public bool Delivery;
}

public unsafe struct ImGuiPayloadPtr
{
    public ImGuiPayload* Handle;
    public bool IsNull => Handle == null;
    public bool IsDelivery() => Handle->Delivery;
}

internal sealed class ImGuiIO
{
    internal Vector2 DisplaySize, DisplayFramebufferScale = Vector2.One;
    internal ImGuiBackendFlags BackendFlags;
    internal float DeltaTime = 1f / 60f;
    internal Vector2 MousePos, MousePosPrev, MouseDelta;
    internal float MouseWheel, QueuedWheel;
    internal readonly bool[] MouseDown = new bool[5], MouseDownPrev = new bool[5], MouseClicked = new bool[5];
    internal readonly Vector2[] MouseClickedPos = new Vector2[5];
    internal bool KeyCtrl, KeyShift, KeyAlt;
    internal readonly HashSet<ImGuiKey> KeysDown = [];
    internal readonly List<char> InputQueueCharacters = [];
    internal bool WantCaptureMouse, WantTextInput;
}

/// <summary>
/// Input events take effect at once; NewFrame turns them into the frame's mouse delta, clicks
/// and wheel.
/// </summary>
public readonly struct ImGuiIOPtr
{
    readonly ImGuiIO _io;
    internal ImGuiIOPtr(ImGuiIO io) => _io = io;
    public ref Vector2 DisplaySize => ref _io.DisplaySize;
    public ref Vector2 DisplayFramebufferScale => ref _io.DisplayFramebufferScale;
    public ref ImGuiBackendFlags BackendFlags => ref _io.BackendFlags;
    public ref float DeltaTime => ref _io.DeltaTime;
    public ref Vector2 MousePos => ref _io.MousePos;
    public ref Vector2 MouseDelta => ref _io.MouseDelta;
    public ref float MouseWheel => ref _io.MouseWheel;
    public ref bool KeyShift => ref _io.KeyShift;
    public ref bool WantCaptureMouse => ref _io.WantCaptureMouse;
    public ref bool WantTextInput => ref _io.WantTextInput;

    public void AddKeyEvent(ImGuiKey key, bool down)
    {
        switch (key)
        {
            case ImGuiKey.ImGuiModCtrl: _io.KeyCtrl = down; break;
            case ImGuiKey.ImGuiModShift: _io.KeyShift = down; break;
            case ImGuiKey.ImGuiModAlt: _io.KeyAlt = down; break;
            default: if (down) _io.KeysDown.Add(key); else _io.KeysDown.Remove(key); break;
        }
    }

    public void AddMousePosEvent(float x, float y) => _io.MousePos = new Vector2(x, y);
    public void AddMouseButtonEvent(int button, bool down) => _io.MouseDown[button] = down;
    /// <summary>
    /// wheelX is dropped here, while Dear ImGui keeps it as the horizontal wheel.
    /// </summary>
    public void AddMouseWheelEvent(float wheelX, float wheelY) => _io.QueuedWheel += wheelY;
    public void AddInputCharacterUTF16(ushort c) => _io.InputQueueCharacters.Add((char)c);
}

internal sealed class ImGuiContext
{
    internal readonly ImGuiIO IO = new();
    internal readonly ImDrawList[] DrawList = GC.AllocateArray<ImDrawList>(1, pinned: true);
    internal readonly ImDrawData[] DrawData = GC.AllocateArray<ImDrawData>(1, pinned: true);
    // Open popups by ID; the value turns true once the popup has been shown.
    internal readonly Dictionary<string, bool> Popups = [];
    internal readonly HashSet<string> SeenWindows = [];
    internal readonly List<string> IdStack = [];
    internal readonly List<(string Id, bool Appearing, bool Popup)> WindowStack = [];
    internal Vector2 Cursor, ItemMin, ItemMax;
}

public readonly struct ImGuiContextPtr
{
    internal readonly ImGuiContext? Handle;
    internal ImGuiContextPtr(ImGuiContext? handle) => Handle = handle;
}

public static class ImGuiP
{
    /// <summary>No widget ever becomes active here, so there is nothing to clear.</summary>
    public static void ClearActiveID() { }
}

public static unsafe class ImGui
{
    const float FontSize = 13f, CharAdvance = 7f, DragThreshold = 6f;
    static ImGuiContext? _current;
    static ImGuiContext Current => _current ?? throw new InvalidOperationException("No current ImGui context.");

    public static ImGuiContextPtr CreateContext()
    {
        var context = new ImGuiContext();
        _current ??= context;
        return new ImGuiContextPtr(context);
    }

    public static ImGuiContextPtr GetCurrentContext() => new(_current);
    public static void SetCurrentContext(ImGuiContextPtr ctx) => _current = ctx.Handle;

    /// <summary>
    /// This only clears the current context, when the given one is current or none is given; the
    /// context itself is left to the garbage collector, and a context that is not current is left
    /// untouched, unlike Dear ImGui, which frees it.
    /// </summary>
    public static void DestroyContext(ImGuiContextPtr ctx = default)
    {
        if (ctx.Handle is null || ctx.Handle == _current) _current = null;
    }

    public static ImGuiIOPtr GetIO() => new(Current.IO);

    public static void NewFrame()
    {
        var context = Current;
        var io = context.IO;
        io.MouseDelta = io.MousePos - io.MousePosPrev;
        io.MousePosPrev = io.MousePos;
        for (var button = 0; button < io.MouseDown.Length; button++)
        {
            io.MouseClicked[button] = io.MouseDown[button] && !io.MouseDownPrev[button];
            if (io.MouseClicked[button]) io.MouseClickedPos[button] = io.MousePos;
            io.MouseDownPrev[button] = io.MouseDown[button];
        }
        io.MouseWheel = io.QueuedWheel;
        io.QueuedWheel = 0;
        context.Cursor = context.ItemMin = context.ItemMax = Vector2.Zero;
    }

    /// <summary>Ends the frame: typed characters are used up and the draw data is rebuilt, empty.</summary>
    public static void Render()
    {
        var context = Current;
        context.IO.InputQueueCharacters.Clear();
        // FramebufferScale is fixed at one and DisplayPos stays zero, whereas Dear ImGui copies
        // the IO's DisplayFramebufferScale into the draw data.
        context.DrawData[0] = new ImDrawData { DisplaySize = context.IO.DisplaySize, FramebufferScale = Vector2.One };
    }

    public static ImDrawDataPtr GetDrawData() => new((ImDrawData*)Unsafe.AsPointer(ref Current.DrawData[0]));

    static ImDrawListPtr DrawList() => new((ImDrawList*)Unsafe.AsPointer(ref Current.DrawList[0]));
    /// <summary>
    /// The three lists are one shared, always empty list here; Dear ImGui keeps a background list,
    /// one list per window and a foreground list.
    /// </summary>
    public static ImDrawListPtr GetBackgroundDrawList() => DrawList();
    public static ImDrawListPtr GetWindowDrawList() => DrawList();
    public static ImDrawListPtr GetForegroundDrawList() => DrawList();
    /// <summary>
    /// This is always the arrow, while Dear ImGui reports the cursor its widgets asked for this
    /// frame, such as the text beam over an input field.
    /// </summary>
    public static ImGuiMouseCursor GetMouseCursor() => ImGuiMouseCursor.Arrow;

    // IDs are paths: a label under the innermost pushed ID or window.
    static string Id(string label) => (Current.IdStack.Count > 0 ? Current.IdStack[^1] : "") + "/" + label;

    static void BeginWindow(string id, bool appearing, bool popup)
    {
        Current.IdStack.Add(id);
        Current.WindowStack.Add((id, appearing, popup));
    }

    static void EndWindow()
    {
        Current.IdStack.RemoveAt(Current.IdStack.Count - 1);
        Current.WindowStack.RemoveAt(Current.WindowStack.Count - 1);
    }

    /// <summary>
    /// This always returns true and leaves pOpen and the flags alone, while Dear ImGui returns
    /// false for a collapsed window and clears pOpen when its close button is pressed. Appearing is
    /// true only on the first Begin ever with a name, since the seen set is never cleared, while
    /// Dear ImGui also reports it when a hidden window shows again.
    /// </summary>
    public static bool Begin(string name, ref bool pOpen, ImGuiWindowFlags flags = ImGuiWindowFlags.None)
    {
        BeginWindow(name, Current.SeenWindows.Add(name), false);
        return true;
    }

    public static bool Begin(string name, ImGuiWindowFlags flags = ImGuiWindowFlags.None)
    {
        BeginWindow(name, Current.SeenWindows.Add(name), false);
        return true;
    }

    public static void End() => EndWindow();
    /// <summary>
    /// The window is reported at the origin and as large as the display, whatever its real place
    /// and size would be.
    /// </summary>
    public static Vector2 GetWindowPos() => Vector2.Zero;
    public static Vector2 GetWindowSize() => Current.IO.DisplaySize;

    public static bool BeginChild(string strId, Vector2 size = default, ImGuiChildFlags childFlags = ImGuiChildFlags.None,
        ImGuiWindowFlags windowFlags = ImGuiWindowFlags.None)
    {
        var id = Id(strId);
        BeginWindow(id, Current.SeenWindows.Add(id), false);
        return true;
    }

    public static void EndChild() => EndWindow();

    public static bool IsWindowAppearing() => Current.WindowStack.Count > 0 && Current.WindowStack[^1].Appearing;
    public static bool IsWindowHovered(ImGuiHoveredFlags flags = ImGuiHoveredFlags.None) => false;
    public static void SetNextWindowPos(Vector2 pos, ImGuiCond cond = ImGuiCond.None, Vector2 pivot = default) { }
    public static void SetNextWindowSize(Vector2 size, ImGuiCond cond = ImGuiCond.None) { }

    public static void OpenPopup(string strId, ImGuiPopupFlags popupFlags = ImGuiPopupFlags.MouseButtonLeft) =>
        Current.Popups.TryAdd(Id(strId), false);

    public static bool BeginPopup(string strId, ImGuiWindowFlags flags = ImGuiWindowFlags.None) => BeginPopupWindow(strId);
    public static bool BeginPopupModal(string name, ImGuiWindowFlags flags = ImGuiWindowFlags.None) => BeginPopupWindow(name);

    /// <summary>
    /// A popup stays open until CloseCurrentPopup and is not closed by a click outside it, as Dear
    /// ImGui closes non-modal popups; a modal takes the same path, so it blocks nothing. Appearing
    /// is true only on the first begin after opening.
    /// </summary>
    static bool BeginPopupWindow(string name)
    {
        var id = Id(name);
        if (!Current.Popups.TryGetValue(id, out var shown)) return false;
        Current.Popups[id] = true;
        BeginWindow(id, !shown, true);
        return true;
    }

    public static void EndPopup() => EndWindow();

    /// <summary>Closes the innermost popup being drawn, with any popups opened from inside it.</summary>
    public static void CloseCurrentPopup()
    {
        var popup = Current.WindowStack.FindLast(window => window.Popup);
        if (!popup.Popup) return;
        foreach (var id in Current.Popups.Keys.Where(id => id == popup.Id || id.StartsWith(popup.Id + "/")).ToList())
            Current.Popups.Remove(id);
    }

    public static bool IsPopupOpen(string strId, ImGuiPopupFlags flags = ImGuiPopupFlags.MouseButtonLeft) =>
        (flags & ImGuiPopupFlags.AnyPopup) != 0 ? Current.Popups.Count > 0 : Current.Popups.ContainsKey(Id(strId));

    public static void PushID(int intId) => Current.IdStack.Add(Id(intId.ToString()));
    public static void PopID() => Current.IdStack.RemoveAt(Current.IdStack.Count - 1);

    // Layout: windows sit at the origin and the cursor moves only when set; items with a given
    // size record their rectangle.
    public static Vector2 GetCursorPos() => Current.Cursor;
    public static float GetCursorPosX() => Current.Cursor.X;
    public static void SetCursorPos(Vector2 localPos) => Current.Cursor = localPos;
    public static void SetCursorScreenPos(Vector2 pos) => Current.Cursor = pos;
    public static Vector2 GetCursorScreenPos() => Current.Cursor;
    public static Vector2 GetContentRegionAvail() => Vector2.Max(Current.IO.DisplaySize - Current.Cursor, Vector2.Zero);
    public static Vector2 GetItemRectMin() => Current.ItemMin;
    public static Vector2 GetItemRectMax() => Current.ItemMax;

    static void SizedItem(Vector2 size)
    {
        Current.ItemMin = Current.Cursor;
        Current.ItemMax = Current.Cursor + size;
    }

    public static void Dummy(Vector2 size) => SizedItem(size);
    public static void Image(ImTextureRef texRef, Vector2 imageSize, Vector2 uv0 = default, Vector2 uv1 = default) => SizedItem(imageSize);

    public static bool ImageButton(string strId, ImTextureRef texRef, Vector2 imageSize)
    {
        SizedItem(imageSize);
        return false;
    }

    /// <summary>
    /// No press is ever reported, even for a click inside the rectangle, unlike Dear ImGui;
    /// ImageButton above behaves the same way.
    /// </summary>
    public static bool InvisibleButton(string strId, Vector2 size, ImGuiButtonFlags flags = ImGuiButtonFlags.None)
    {
        SizedItem(size);
        return false;
    }

    /// <summary>Text is measured in a fixed-width 13 px font, line by line.</summary>
    public static Vector2 CalcTextSize(string text, bool hideTextAfterDoubleHash = false, float wrapWidth = -1)
    {
        // wrapWidth is ignored, so long lines are never wrapped as in Dear ImGui; for example
        // "ab\ncde" measures 3 × 7 = 21 wide by 2 × 13 = 26 high.
        if (hideTextAfterDoubleHash && text.IndexOf("##", StringComparison.Ordinal) is >= 0 and var cut) text = text[..cut];
        var lines = text.Split('\n');
        return new Vector2(lines.Max(line => line.Length) * CharAdvance, lines.Length * FontSize);
    }

    /// <summary>Packs a colour as 0xAABBGGRR, each channel clamped to 0..1 and rounded.</summary>
    public static uint GetColorU32(Vector4 col)
    {
        // Dear ImGui also multiplies alpha by the style's Alpha, which this stub leaves out; (1,
        // 0.5, 0, 1) packs to 0xFF0080FF.
        static uint Channel(float value) => (uint)(Math.Clamp(value, 0f, 1f) * 255f + 0.5f);
        return Channel(col.X) | Channel(col.Y) << 8 | Channel(col.Z) << 16 | Channel(col.W) << 24;
    }

    public static ImTextureID GetTexID(ref ImTextureRef self) => self.TexData != null ? self.TexData->TexID : self.TexID;

    public static bool IsMouseDown(ImGuiMouseButton button) => Current.IO.MouseDown[(int)button];
    /// <summary>
    /// The repeat argument is ignored and double clicks are never reported, while Dear ImGui tracks
    /// both.
    /// </summary>
    public static bool IsMouseClicked(ImGuiMouseButton button, bool repeat = false) => Current.IO.MouseClicked[(int)button];
    public static bool IsMouseDoubleClicked(ImGuiMouseButton button) => false;

    public static bool IsMouseDragging(ImGuiMouseButton button, float lockThreshold = -1)
    {
        var io = Current.IO;
        // This uses the current distance from where the button went down, so a drag that comes
        // back near its start stops counting; Dear ImGui keeps counting once the farthest distance
        // has passed the threshold.
        return io.MouseDown[(int)button]
            && Vector2.Distance(io.MousePos, io.MouseClickedPos[(int)button]) >= (lockThreshold < 0 ? DragThreshold : lockThreshold);
    }

    // No widget is ever hovered, activated or edited.
    public static bool IsAnyItemActive() => false;
    public static bool IsItemActive() => false;
    public static bool IsItemActivated() => false;
    public static bool IsItemDeactivated() => false;
    public static bool IsItemDeactivatedAfterEdit() => false;
    public static bool IsItemHovered(ImGuiHoveredFlags flags = ImGuiHoveredFlags.None) => false;
    public static bool IsItemClicked(ImGuiMouseButton mouseButton = ImGuiMouseButton.Left) => false;
    public static bool Button(string label, Vector2 size = default) => false;
    public static bool SmallButton(string label) => false;
    public static bool RadioButton(string label, bool active) => false;
    public static bool ColorButton(string descId, Vector4 col, ImGuiColorEditFlags flags = ImGuiColorEditFlags.None, Vector2 size = default) => false;
    public static bool Selectable(string label, bool selected = false, ImGuiSelectableFlags flags = ImGuiSelectableFlags.None, Vector2 size = default) => false;
    public static bool Checkbox(string label, ref bool v) => false;
    public static bool ColorEdit3(string label, ref Vector3 col, ImGuiColorEditFlags flags = ImGuiColorEditFlags.None) => false;
    public static bool Combo(string label, ref int currentItem, string itemsSeparatedByZeros, int popupMaxHeightInItems = -1) => false;
    public static bool Combo(string label, ref int currentItem, string[] items, int itemsCount, int popupMaxHeightInItems = -1) => false;
    public static bool DragFloat(string label, ref float v, float vSpeed = 1, float vMin = 0, float vMax = 0, string format = "%.3f", ImGuiSliderFlags flags = ImGuiSliderFlags.None) => false;
    public static bool DragFloat2(string label, ref Vector2 v, float vSpeed = 1, float vMin = 0, float vMax = 0, string format = "%.3f", ImGuiSliderFlags flags = ImGuiSliderFlags.None) => false;
    public static bool DragFloat3(string label, ref Vector3 v, float vSpeed = 1, float vMin = 0, float vMax = 0, string format = "%.3f", ImGuiSliderFlags flags = ImGuiSliderFlags.None) => false;
    public static bool DragInt(string label, ref int v, float vSpeed = 1, int vMin = 0, int vMax = 0, string format = "%d", ImGuiSliderFlags flags = ImGuiSliderFlags.None) => false;
    public static bool SliderFloat(string label, ref float v, float vMin, float vMax, string format = "%.3f", ImGuiSliderFlags flags = ImGuiSliderFlags.None) => false;
    public static bool SliderInt(string label, ref int v, int vMin, int vMax, string format = "%d", ImGuiSliderFlags flags = ImGuiSliderFlags.None) => false;
    public static bool InputInt(string label, ref int v, int step = 1, int stepFast = 100, ImGuiInputTextFlags flags = ImGuiInputTextFlags.None) => false;
    public static bool InputText(string label, ref string buf, nuint bufSize, ImGuiInputTextFlags flags = ImGuiInputTextFlags.None) => false;
    public static bool InputTextWithHint(string label, string hint, ref string buf, nuint bufSize, ImGuiInputTextFlags flags = ImGuiInputTextFlags.None) => false;
    public static bool InputTextMultiline(string label, ref string buf, nuint bufSize, Vector2 size = default, ImGuiInputTextFlags flags = ImGuiInputTextFlags.None) => false;

    // Combos, tree nodes and drop targets stay closed; a header is open when it starts open.
    public static bool BeginCombo(string label, string previewValue, ImGuiComboFlags flags = ImGuiComboFlags.None) => false;
    public static void EndCombo() { }
    public static bool TreeNode(string label) => false;
    public static void TreePop() { }
    public static bool CollapsingHeader(string label, ImGuiTreeNodeFlags flags = ImGuiTreeNodeFlags.None) => (flags & ImGuiTreeNodeFlags.DefaultOpen) != 0;
    public static bool BeginDragDropTarget() => false;
    public static void EndDragDropTarget() { }
    public static bool BeginDragDropSource(ImGuiDragDropFlags flags = ImGuiDragDropFlags.None) => false;
    public static bool SetDragDropPayload(string type, void* data, nuint sz, ImGuiCond cond = ImGuiCond.None) => false;
    public static void EndDragDropSource() { }
    public static bool BeginPopupContextItem(string strId) => false;
    public static ImGuiPayloadPtr AcceptDragDropPayload(string type, ImGuiDragDropFlags flags = ImGuiDragDropFlags.None) => default;

    // Drawing-only calls: nothing is laid out or drawn.
    public static void TextUnformatted(string text, string? textEnd = null) { }
    public static void TextDisabled(string text) { }
    public static void TextWrapped(string text) { }
    public static void TextColored(Vector4 col, string text) { }
    public static void SeparatorText(string label) { }
    public static void Separator() { }
    public static void SameLine(float offsetFromStartX = 0, float spacing = -1) { }
    public static void AlignTextToFramePadding() { }
    public static void BeginGroup() { }
    public static void EndGroup() { }
    public static void BeginDisabled(bool disabled = true) { }
    public static void EndDisabled() { }
    public static void ProgressBar(float fraction, Vector2 sizeArg = default, string? overlay = null) { }
    public static void SetTooltip(string text) { }
    public static void SetNextItemWidth(float itemWidth) { }
    public static void SetKeyboardFocusHere(int offset = 0) { }
    public static void PushStyleColor(ImGuiCol idx, Vector4 col) { }
    public static void PopStyleColor(int count = 1) { }
    public static void PushTextWrapPos(float wrapLocalPosX = 0) { }
    public static void PopTextWrapPos() { }
}
