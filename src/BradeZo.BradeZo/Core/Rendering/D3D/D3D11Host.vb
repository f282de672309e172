' Embeds a native child window in a WPF layout and forwards drawing, resizing, scene, camera and
' picking calls to a D3D11Renderer that targets that window. BuildWindowCore creates the window
' and renderer, Tick draws a frame and keeps the back buffer matched to the client size, and
' DestroyWindowCore tears both down. When an editor session is attached, WndProc turns Win32
' mouse, keyboard and focus messages into editor calls. The editor attaches in whichever of
' BuildWindowCore or SetEditor runs second, so the two can be called in either order.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Runtime.InteropServices
Imports System.Windows
Imports System.Windows.Interop
Imports System.Windows.Media

Namespace Core.Rendering.D3D

    ''' <summary>
    ''' Hosts a child HWND inside a WPF layout and drives a <see cref="D3D11Renderer"/>
    ''' that draws into it.
    ''' </summary>
    Public Class D3D11Host
        Inherits HwndHost

    '   This class is used to host a D3D11 renderer in a WPF application. It creates a child HWND and initializes the D3D11 renderer to draw into that window.
    '-- Public method --------------------------------

        Public Event InitializationFailed As EventHandler(Of Exception)


        Protected Overrides Function BuildWindowCore(hwndParent As HandleRef) As HandleRef
            Const EditorHostStyle As Integer = CInt(NativeMethods.EditorHostStyle)

            ' The window starts at 100x100 to match the renderer's initial size; SyncPixelSize
            ' resizes the renderer to the real client area later.
            _Hwnd = NativeMethods.CreateWindowEx(0, "static", "", EditorHostStyle, 0, 0, 100, 100,
                                                hwndParent.Handle, IntPtr.Zero,
                                                IntPtr.Zero, IntPtr.Zero)

            Dim Created As New D3D11Renderer()
            ' On failure the renderer is disposed and the event is raised, but the HWND is still
            ' returned so HwndHost keeps a valid handle; the forwarding methods then do nothing.
            Try
                Created.Initialize(_Hwnd, 100, 100, Vortice.Direct3D.DriverType.Hardware)
                _Renderer = Created
                ' Attaches an editor only if SetEditor was called before the window existed.
                If _EditorSession IsNot Nothing Then _Editor = Created.AttachEditor(_EditorSession, _WorkspacePath)
            Catch ex As Exception
                Created.Dispose()
                _Renderer = Nothing
                RaiseEvent InitializationFailed(Me, ex)
            End Try

            Return New HandleRef(Me, _Hwnd)
        End Function

        Protected Overrides Sub DestroyWindowCore(hwnd As HandleRef)
            _Renderer?.Dispose()
            _Renderer = Nothing
            _Editor = Nothing
            NativeMethods.DestroyWindow(hwnd.Handle)
            _Hwnd = IntPtr.Zero
            ' Zeroing the cached size makes the next rebuilt window always trigger a Resize, even
            ' at the same dimensions.
            _LastPixelWidth = 0
            _LastPixelHeight = 0
        End Sub

        Protected Overrides Sub OnRenderSizeChanged(info As SizeChangedInfo)
            MyBase.OnRenderSizeChanged(info)
            SyncPixelSize()
        End Sub

        Private Sub SyncPixelSize()
            Dim Bounds As NativeMethods.ClientRect
            ' GetClientRect reports left and top as 0, so Right and Bottom are the pixel width and
            ' height; a collapsed or zero-size client is skipped.
            If _Renderer Is Nothing OrElse _Hwnd = IntPtr.Zero OrElse
               Not NativeMethods.GetClientRect(_Hwnd, Bounds) OrElse
               Bounds.Right < 1 OrElse Bounds.Bottom < 1 Then
                Return
            End If
            ' Resize runs only when the size differs from the last applied one, so repeated ticks
            ' at a steady size cost nothing.
            If Bounds.Right <> _LastPixelWidth OrElse Bounds.Bottom <> _LastPixelHeight Then
                _Renderer.Resize(Bounds.Right, Bounds.Bottom)
                _LastPixelWidth = Bounds.Right
                _LastPixelHeight = Bounds.Bottom
            End If
        End Sub

        ''' <summary>Render one frame.  Safe to call when uninitialised.</summary>
        Public Sub Tick()
            If _Editor IsNot Nothing Then
                ' DPI is read every frame so that editor scaling follows the window when it moves
                ' between monitors.
                _EditorDpi = CSng(VisualTreeHelper.GetDpi(Me).DpiScaleX)
                _Renderer.EditorDpi = _EditorDpi
            End If
            SyncPixelSize()
            _Renderer?.Render()
            If _Editor Is Nothing Then Return

            Dim CursorPoint As New NativeMethods.NativePoint
            ' The editor's cursor is applied each frame while any button is held (capture is
            ' active) or while the pointer is over this window, so the shape changes without
            ' waiting for mouse movement.
            If _MouseButtons <> 0 OrElse
               (NativeMethods.GetCursorPos(CursorPoint) AndAlso
                NativeMethods.WindowFromPoint(CursorPoint) = _Hwnd) Then
                NativeMethods.SetCursor(NativeMethods.LoadCursor(
                    IntPtr.Zero, New IntPtr(_Editor.NativeCursorId)))
            End If
        End Sub

        Public Sub SetEditor(session As Global.BradeZo.UiInterop.IEditorSession, Optional workspacePath As String = Nothing)
            _EditorSession = session
            _WorkspacePath = workspacePath
            ' With no renderer yet, the session is only stored and BuildWindowCore attaches it.
            If _Renderer IsNot Nothing Then _Editor = _Renderer.AttachEditor(session, _WorkspacePath)
        End Sub

        Public Sub SaveEditorWorkspace()
            _Editor?.SaveWorkspace()
        End Sub

        Public Sub CancelEditorInput()
            _Editor?.Cancel()
        End Sub

        Protected Overrides Function WndProc(hwnd As IntPtr, msg As Integer,
                                             wParam As IntPtr, lParam As IntPtr,
                                             ByRef handled As Boolean) As IntPtr
            If _Editor IsNot Nothing Then
                ' X comes from the low word of lParam and Y from the word above it.
                Dim X As Integer = NativeMethods.SignedWord(lParam.ToInt64())
                Dim Y As Integer = NativeMethods.SignedWord(lParam.ToInt64() >> 16)
                Select Case msg
                    ' WM_SETCURSOR: only the client-area hit test (1) gets the editor cursor;
                    ' other hit tests fall through to the default handling.
                    Case &H20
                        If NativeMethods.SignedWord(lParam.ToInt64()) = 1 Then
                            NativeMethods.SetCursor(NativeMethods.LoadCursor(
                                IntPtr.Zero, New IntPtr(_Editor.NativeCursorId)))
                            handled = True
                            Return New IntPtr(1)
                        End If
                    ' WM_GETDLGCODE: returning 0x87 asks for arrows, tab, characters and all keys,
                    ' so the editor receives them instead of dialog navigation.
                    Case &H87
                        handled = True
                        Return New IntPtr(&H87)
                    Case &H200
                        _Editor.Mouse(X, Y, -1, False, 0.0F, _EditorDpi)
                    ' Button-down and double-click messages take focus and capture; right maps to
                    ' 1, left to 0, and middle to 2.
                    Case &H201, &H203, &H204, &H206, &H207, &H209
                        NativeMethods.SetFocus(hwnd)
                        NativeMethods.SetCapture(hwnd)
                        Dim Button As Integer = If(msg = &H204 OrElse msg = &H206, 1, If(msg = &H201 OrElse msg = &H203, 0, 2))
                        ' Bit n records button n; for example, left then right down gives 1 Or 2 =
                        ' 3.
                        _MouseButtons = _MouseButtons Or (1 << Button)
                        _Editor.Mouse(X, Y, Button, True, 0.0F, _EditorDpi)
                        handled = True
                    Case &H202, &H205, &H208
                        Dim Button As Integer = If(msg = &H205, 1, If(msg = &H202, 0, 2))
                        _MouseButtons = _MouseButtons And Not (1 << Button)
                        _Editor.Mouse(X, Y, Button, False, 0.0F, _EditorDpi)
                        ' Capture is kept until every button is up: with 3, releasing right leaves
                        ' 1 and capture stays until left is released.
                        If _MouseButtons = 0 Then
                            ' ReleaseCapture sends WM_CAPTURECHANGED synchronously, and this flag
                            ' stops that message from being taken as a lost capture that cancels
                            ' the editor.
                            _ReleasingCapture = True
                            Try
                                NativeMethods.ReleaseCapture()
                            Finally
                                _ReleasingCapture = False
                            End Try
                        End If
                        handled = True
                    Case &H20A
                        ' WM_MOUSEWHEEL carries screen coordinates, so they are converted to
                        ' client space; the delta is divided by 120 per notch, for example 240
                        ' gives 2.0.
                        Dim Point As New NativeMethods.NativePoint With {.X = X, .Y = Y}
                        NativeMethods.ScreenToClient(hwnd, Point)
                        _Editor.Mouse(Point.X, Point.Y, -1, False,
                                      NativeMethods.SignedWord(wParam.ToInt64() >> 16) / 120.0F, _EditorDpi)
                        handled = True
                    Case &H100, &H101, &H104, &H105
                        ' Down is true for WM_KEYDOWN and WM_SYSKEYDOWN; the flags read the Ctrl,
                        ' Shift and Alt high bits from GetKeyState.
                        _Editor.Key(wParam.ToInt32(), msg = &H100 OrElse msg = &H104,
                                   (NativeMethods.GetKeyState(&H11) And &H8000S) <> 0,
                                   (NativeMethods.GetKeyState(&H10) And &H8000S) <> 0,
                                   (NativeMethods.GetKeyState(&H12) And &H8000S) <> 0)
                        handled = True
                    Case &H102
                        _Editor.Character(CUShort(wParam.ToInt64() And &HFFFFL))
                        handled = True
                    ' On focus loss the editor input is cancelled, but the message is not marked
                    ' handled, so the base handler still sees it.
                    Case &H8
                        _Editor.Cancel()
                    Case &H215
                        ' Capture taken away by something else clears the button mask and cancels
                        ' the editor input.
                        If Not _ReleasingCapture Then
                            _MouseButtons = 0
                            _Editor.Cancel()
                        End If
                End Select
            End If
            ' Handled messages return 0; everything else, including messages when no editor is
            ' attached, goes to HwndHost.
            Return If(handled, IntPtr.Zero, MyBase.WndProc(hwnd, msg, wParam, lParam, handled))
        End Function

        ''' <summary>Hand the current camera state to the renderer.</summary>
        Public Sub UpdateCamera(pos As Numerics.Vector3, target As Numerics.Vector3,
                                up As Numerics.Vector3, fovDegrees As Single, maxSteps As Integer)
            _Renderer?.UpdateCamera(pos, target, up, fovDegrees, maxSteps)
        End Sub

        ''' <summary>
        ''' Hand an SDF scene to the renderer, together with its identity and revision.
        ''' </summary>
        Public Sub UpdateScene(root As SDF.ISdf,
                               Optional sceneIdentity As Object = Nothing,
                               Optional revision As Guid = Nothing)
            _Renderer?.UpdateScene(root, sceneIdentity, revision)
        End Sub

        Public ReadOnly Property TextureDiagnostic As String
            Get
                ' Returns an empty string when no renderer exists.
                Return If(_Renderer?.TextureDiagnostic, "")
            End Get
        End Property

        ''' <summary>Ask the renderer to invalidate the editor scene.</summary>
        Public Sub InvalidateEditorScene()
            _Renderer?.InvalidateEditorScene()
        End Sub

        ''' <summary>Select the boolean operation rendered by the D3D renderer.</summary>
        Public Sub SetBooleanOpMode(mode As Integer)
            _Renderer?.SetBooleanOpMode(mode)
        End Sub

        ''' <summary>Read the object ID of the primitive under a client pixel, or -1.</summary>
        Public Function PickPrimitiveIdAt(x As Integer, y As Integer) As Integer
            ' -1 stands for no hit and is also returned when no renderer exists.
            Return If(_Renderer Is Nothing, -1, _Renderer.PickPrimitiveIdAt(x, y))
        End Function

        ''' <summary>Read the transform-editor gizmo axis at a client pixel.</summary>
        Public Function PickGizmoAxisAt(x As Integer, y As Integer) As Integer
            Return If(_Renderer Is Nothing, -1, _Renderer.PickGizmoAxisAt(x, y))
        End Function

        ''' <summary>Adjust the raymarch quality parameters.</summary>
        Public Sub SetRaymarchQuality(maxSteps As Integer, epsilon As Single)
            _Renderer?.SetRaymarchQuality(maxSteps, epsilon)
        End Sub

        Public Sub UpdateGizmoConstants(pos As Numerics.Vector3, axisLen As Single,
                                        axisRadius As Single, activeAxis As Integer, enabled As Integer,
                                        Optional gizmoMode As Integer = 0)
            _Renderer?.UpdateGizmoConstants(pos, axisLen, axisRadius, activeAxis, enabled, gizmoMode)
        End Sub

        '-- Private fields --------------------------------

        Private _Renderer As D3D11Renderer
        ''' <summary>
        ''' The child window created in BuildWindowCore; zero before creation and after destruction.
        ''' </summary>
        Private _Hwnd As IntPtr
        Private _EditorSession As Global.BradeZo.UiInterop.IEditorSession
        Private _WorkspacePath As String
        Private _Editor As Global.BradeZo.UiInterop.ImGuiPrototypeLayer
        ''' <summary>
        ''' Stays 1.0 until Tick reads the real DPI; it is passed with every mouse event.
        ''' </summary>
        Private _EditorDpi As Single = 1.0!
        ''' <summary>
        ''' The last size passed to Resize, used to skip redundant resizes.
        ''' </summary>
        Private _LastPixelWidth As Integer
        Private _LastPixelHeight As Integer
        ''' <summary>
        ''' Bitmask of held buttons: bit 0 left, bit 1 right, bit 2 middle.
        ''' </summary>
        Private _MouseButtons As Integer
        Private _ReleasingCapture As Boolean

    End Class

End Namespace
