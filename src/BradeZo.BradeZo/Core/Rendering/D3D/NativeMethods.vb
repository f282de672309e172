Option Strict On
Option Explicit On

Imports System.Runtime.InteropServices

Namespace Core.Rendering.D3D

    ''' <summary>
    ''' Holds the Win32 style flags, struct layouts and user32 imports that the D3D11 host uses to
    ''' create its child window, route mouse and keyboard input and set the cursor; every member is
    ''' shared.
    ''' </summary>
    Friend NotInheritable Class NativeMethods

        ''' <summary>
        ''' WS_CHILD ties the window to the WPF parent handle passed to CreateWindowEx, so it moves
        ''' and clips with the host.
        ''' </summary>
        Public Const WS_CHILD As UInteger = &H40000000UI
        Public Const WS_VISIBLE As UInteger = &H10000000UI
        Public Const SS_NOTIFY As UInteger = &H100UI
        ''' <summary>
        ''' The host passes this as one style argument, so changing a flag here changes the window
        ''' it creates.
        ''' </summary>
        Public Const EditorHostStyle As UInteger = WS_CHILD Or WS_VISIBLE Or SS_NOTIFY

        ''' <summary>
        ''' Field order matches the Win32 RECT layout.
        ''' </summary>
        <StructLayout(LayoutKind.Sequential)>
        Public Structure ClientRect
            Public Left As Integer
            Public Top As Integer
            Public Right As Integer
            Public Bottom As Integer
        End Structure

        ''' <summary>
        ''' Matches the Win32 POINT layout. WindowFromPoint takes it by value.
        ''' </summary>
        <StructLayout(LayoutKind.Sequential)>
        Public Structure NativePoint
            Public X As Integer
            Public Y As Integer
        End Structure

        ''' <summary>
        ''' Unicode marshalling binds to CreateWindowExW and passes the class name as UTF-16.
        ''' </summary>
        <DllImport("user32.dll", EntryPoint:="CreateWindowEx",
                   CharSet:=CharSet.Unicode, SetLastError:=True)>
        Public Shared Function CreateWindowEx(
            dwExStyle As Integer, lpClassName As String, lpWindowName As String,
            dwStyle As Integer, X As Integer, Y As Integer, nWidth As Integer,
            nHeight As Integer, hWndParent As IntPtr, hMenu As IntPtr,
            hInstance As IntPtr, lpParam As IntPtr) As IntPtr
        End Function

        ''' <summary>
        ''' With SetLastError, a failure code can be read through Marshal.GetLastWin32Error, but
        ''' DestroyWindowCore ignores the result.
        ''' </summary>
        <DllImport("user32.dll", EntryPoint:="DestroyWindow", SetLastError:=True)>
        Public Shared Function DestroyWindow(hWnd As IntPtr) As Boolean
        End Function

        ''' <summary>
        ''' Returns the window that had focus before, which WndProc discards.
        ''' </summary>
        <DllImport("user32.dll", EntryPoint:="SetFocus")>
        Public Shared Function SetFocus(hwnd As IntPtr) As IntPtr
        End Function

        ''' <summary>
        ''' Returns the previous capture window, which is also discarded.
        ''' </summary>
        <DllImport("user32.dll", EntryPoint:="SetCapture")>
        Public Shared Function SetCapture(hwnd As IntPtr) As IntPtr
        End Function

        <DllImport("user32.dll", EntryPoint:="ReleaseCapture")>
        Public Shared Function ReleaseCapture() As Boolean
        End Function

        ''' <summary>
        ''' Reports key state as of the message being processed, not the live hardware state.
        ''' </summary>
        <DllImport("user32.dll", EntryPoint:="GetKeyState")>
        Public Shared Function GetKeyState(key As Integer) As Short
        End Function

        ''' <summary>
        ''' With a zero instance handle, the resource value is taken as a predefined system cursor
        ''' id, so the host wraps NativeCursorId in an IntPtr.
        ''' </summary>
        <DllImport("user32.dll", EntryPoint:="LoadCursor", CharSet:=CharSet.Unicode)>
        Public Shared Function LoadCursor(instance As IntPtr, resource As IntPtr) As IntPtr
        End Function

        <DllImport("user32.dll", EntryPoint:="SetCursor")>
        Public Shared Function SetCursor(cursor As IntPtr) As IntPtr
        End Function

        ''' <summary>
        ''' Reports screen coordinates, which Tick passes straight to WindowFromPoint.
        ''' </summary>
        <DllImport("user32.dll", EntryPoint:="GetCursorPos")>
        Public Shared Function GetCursorPos(ByRef point As NativePoint) As Boolean
        End Function

        ''' <summary>
        ''' Returns the topmost window at a screen point, so an overlapping window stops Tick from
        ''' setting the cursor.
        ''' </summary>
        <DllImport("user32.dll", EntryPoint:="WindowFromPoint")>
        Public Shared Function WindowFromPoint(point As NativePoint) As IntPtr
        End Function

        <DllImport("user32.dll", EntryPoint:="GetClientRect")>
        Public Shared Function GetClientRect(hwnd As IntPtr, ByRef bounds As ClientRect) As Boolean
        End Function

        ''' <summary>
        ''' Rewrites the point in place through ByRef, and is used only for wheel messages.
        ''' </summary>
        <DllImport("user32.dll", EntryPoint:="ScreenToClient")>
        Public Shared Function ScreenToClient(hwnd As IntPtr, ByRef point As NativePoint) As Boolean
        End Function

        ''' <summary>
        ''' Sign-extends the low 16 bits: &amp;HFFFF gives -1, &amp;H0005 gives 5.
        ''' </summary>
        Public Shared Function SignedWord(value As Long) As Integer
            ' Bits above 16 are masked off, so a shifted lParam yields its high word. Example:
            ' &H1FFFE masks to &HFFFE (65534), Xor gives &H7FFE (32766), and subtracting 32768
            ' gives -2.
            Return (CInt(value And &HFFFFL) Xor &H8000) - &H8000
        End Function

        ''' <summary>
        ''' The private constructor prevents instances.
        ''' </summary>
        Private Sub New()
        End Sub

    End Class

End Namespace
