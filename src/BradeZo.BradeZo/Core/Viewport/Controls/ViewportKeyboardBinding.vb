' Listens for arrow, Page Up and Page Down keys on a host element and forwards them as nudge
' directions to a KeyboardNudgeController, reporting its diagnostics through an optional callback.
' Key down starts or repeats a nudge only with no modifier or with Shift alone, and only when
' canStart allows it; key up releases the matching direction. Held keys are canceled by Escape, by
' focus moving outside the host or into a value editor, by the host unloading, and by Dispose,
' which also removes every handler it added.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Media3D
Imports BradeZo.BradeZo.ViewModels

Namespace Core.Viewport.Controls
    Public NotInheritable Class ViewportKeyboardBinding
        Implements IDisposable

        Private ReadOnly _host As FrameworkElement
        Private ReadOnly _getScene As Func(Of SceneViewModel)
        Private ReadOnly _canStart As Func(Of Boolean)
        Private ReadOnly _report As Action(Of String)
        ''' <summary>
        ''' By default reads Keyboard.Modifiers at the moment each key goes down.
        ''' </summary>
        Private ReadOnly _getModifiers As Func(Of ModifierKeys)
        Private ReadOnly _controller As New KeyboardNudgeController
        Private _disposed As Boolean

        Public Sub New(host As FrameworkElement, getScene As Func(Of SceneViewModel), canStart As Func(Of Boolean), Optional report As Action(Of String) = Nothing, Optional getModifiers As Func(Of ModifierKeys) = Nothing)
            If host Is Nothing Then Throw New ArgumentNullException(NameOf(host))
            If getScene Is Nothing Then Throw New ArgumentNullException(NameOf(getScene))
            If canStart Is Nothing Then Throw New ArgumentNullException(NameOf(canStart))
            _host = host
            _getScene = getScene
            _canStart = canStart
            _report = report
            _getModifiers = If(getModifiers, Function() Keyboard.Modifiers)

            ' Key down skips events already handled, so a child that used the key keeps it. Key up
            ' and focus loss pass True to receive handled events too, so a release still arrives
            ' after another handler marked it handled.
            _host.AddHandler(Keyboard.PreviewKeyDownEvent, New KeyEventHandler(AddressOf OnKeyDown))
            _host.AddHandler(Keyboard.PreviewKeyUpEvent, New KeyEventHandler(AddressOf OnKeyUp), True)
            _host.AddHandler(Keyboard.LostKeyboardFocusEvent, New KeyboardFocusChangedEventHandler(AddressOf OnFocusLost), True)
            AddHandler _host.Unloaded, AddressOf OnUnloaded
        End Sub

        Private Sub OnKeyDown(sender As Object, e As KeyEventArgs)
            ' Keys typed into a text box, slider, combo box or similar editor belong to that
            ' editor and are left alone.
            If _disposed OrElse e.Handled OrElse IsValueEditor(TryCast(e.OriginalSource, DependencyObject)) Then Return
            ' Escape is swallowed only while a nudge key is held. Otherwise it falls through,
            ' fails TryMap and is left for other handlers.
            If e.Key = Key.Escape AndAlso _controller.HasPressedKeys Then Cancel() : e.Handled = True : Return

            Dim direction As NudgeDirection = Nothing
            If Not TryMap(e.Key, direction) Then Return

            ' Modifiers must match exactly: Shift alone passes True to Press, and combinations
            ' such as Ctrl+Shift or Alt are ignored without marking the event handled.
            Select Case _getModifiers()
                Case ModifierKeys.None
                    ' canStart is checked on every key down, including repeats, but not on key up,
                    ' so a held key can still be released.
                    If Not _canStart() Then Return
                    ' Press's result decides whether the key is marked handled, and the scene is
                    ' fetched fresh each time.
                    e.Handled = _controller.Press(_getScene(), direction, False, e.IsRepeat)
                Case ModifierKeys.Shift
                    If Not _canStart() Then Return
                    e.Handled = _controller.Press(_getScene(), direction, True, e.IsRepeat)
                Case Else
                    Return
            End Select
            If _controller.LastDiagnostic IsNot Nothing Then _report?.Invoke(_controller.LastDiagnostic)
        End Sub

        Private Sub OnKeyUp(sender As Object, e As KeyEventArgs)
            If _disposed Then Return
            Dim direction As NudgeDirection = Nothing
            If Not TryMap(e.Key, direction) Then Return
            Try
                ' An exception from Release is reported instead of escaping the input handler.
                If _controller.Release(direction) Then e.Handled = True
            Catch ex As Exception
                _report?.Invoke("Nudge canceled: " & ex.Message)
            End Try
        End Sub

        Private Sub OnFocusLost(sender As Object, e As KeyboardFocusChangedEventArgs)
            Dim target = TryCast(e.NewFocus, DependencyObject)
            ' NewFocus is Nothing when focus leaves the application; IsWithin treats that as
            ' outside, so the nudge is canceled.
            If Not IsWithin(_host, target) OrElse IsValueEditor(target) Then Cancel()
        End Sub

        Private Sub OnUnloaded(sender As Object, e As RoutedEventArgs)
            Cancel()
        End Sub

        Public Sub Cancel()
            _controller.Cancel()
        End Sub

        ''' <summary>
        ''' Walks up from source through visual, content and logical parents. Returns True at the
        ''' first text box, password box, combo box, RangeBase, or any type from an
        ''' Xceed.Wpf.Toolkit namespace; Nothing returns False.
        ''' </summary>
        Public Shared Function IsValueEditor(source As DependencyObject) As Boolean
            Dim current = source
            While current IsNot Nothing
                If TypeOf current Is TextBoxBase OrElse TypeOf current Is PasswordBox OrElse
                   TypeOf current Is ComboBox OrElse TypeOf current Is RangeBase OrElse
                   If(current.GetType().Namespace, "").StartsWith("Xceed.Wpf.Toolkit", StringComparison.Ordinal) Then Return True
                current = ParentOf(current)
            End While
            Return False
        End Function

        Private Shared Function IsWithin(host As DependencyObject, target As DependencyObject) As Boolean
            Dim current = target
            While current IsNot Nothing
                ' Compares by identity, so the host itself counts as within.
                If ReferenceEquals(host, current) Then Return True
                current = ParentOf(current)
            End While
            Return False
        End Function

        Private Shared Function ParentOf(element As DependencyObject) As DependencyObject
            ' Visuals use the visual parent and fall back to the logical parent. Content elements
            ' have no visual parent, so ContentOperations is asked first.
            If TypeOf element Is Visual OrElse TypeOf element Is Visual3D Then
                Return If(VisualTreeHelper.GetParent(element), LogicalTreeHelper.GetParent(element))
            End If
            Dim contentElement = TryCast(element, ContentElement)
            Dim parent As DependencyObject = If(contentElement Is Nothing, Nothing, ContentOperations.GetParent(contentElement))
            Return If(parent, LogicalTreeHelper.GetParent(element))
        End Function

        ''' <summary>
        ''' Only these six keys are nudges; any other key returns False and leaves direction
        ''' untouched.
        ''' </summary>
        Private Shared Function TryMap(pressedKey As Key, ByRef direction As NudgeDirection) As Boolean
            Select Case pressedKey
                Case Key.Left : direction = NudgeDirection.Left : Return True
                Case Key.Right : direction = NudgeDirection.Right : Return True
                Case Key.Up : direction = NudgeDirection.Up : Return True
                Case Key.Down : direction = NudgeDirection.Down : Return True
                Case Key.PageUp : direction = NudgeDirection.Forward : Return True
                Case Key.PageDown : direction = NudgeDirection.Backward : Return True
                Case Else : Return False
            End Select
        End Function

        ''' <summary>
        ''' A second call returns at once. Handlers are removed in Finally, so they go even if
        ''' Cancel throws; new delegate instances match the added ones because delegate equality
        ''' compares target and method.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Return
            Try
                Cancel()
            Finally
                _disposed = True
                _host.RemoveHandler(Keyboard.PreviewKeyDownEvent, New KeyEventHandler(AddressOf OnKeyDown))
                _host.RemoveHandler(Keyboard.PreviewKeyUpEvent, New KeyEventHandler(AddressOf OnKeyUp))
                _host.RemoveHandler(Keyboard.LostKeyboardFocusEvent, New KeyboardFocusChangedEventHandler(AddressOf OnFocusLost))
                RemoveHandler _host.Unloaded, AddressOf OnUnloaded
            End Try
        End Sub
    End Class
End Namespace
