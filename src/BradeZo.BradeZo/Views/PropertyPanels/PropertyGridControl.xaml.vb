' Edits the bound Target in an Xceed PropertyGrid and groups its changes into undoable edits
' through an EditGestureSession. A SceneNode is wrapped in a SceneNodeDynamicDescriptor whose
' pre-edit callback checks that the selection is still current and opens a gesture on the active
' scene; any other target is shown directly. Each change the target reports restarts a 300 ms
' timer, which commits the gesture if no drag or keyboard focus is inside. Enter, focus leaving, a
' new target or a new scene also commit it, while Escape, or lost capture with the left button
' down, cancels it. Unloaded suspends the control, Loaded resumes it, and Dispose ends it.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Windows.Threading
Imports BradeZo.BradeZo.Core.Scene.SceneGraph
Imports BradeZo.BradeZo.ViewModels
Imports Xceed.Wpf.Toolkit.PropertyGrid

Namespace Views.PropertyPanels

Partial Public Class PropertyGridControl
  Inherits UserControl
  Implements IDisposable

  ''' <summary>
  ''' The single target whose PropertyChanged is currently handled.
  ''' </summary>
  Private _targetInpc As INotifyPropertyChanged
  Private ReadOnly _undoTimer As DispatcherTimer
  Private ReadOnly _gesture As EditGestureSession = New EditGestureSession()
  ''' <summary>
  ''' True from left-button down to up. While set, timer and queued commits are held back so a drag
  ''' stays one edit.
  ''' </summary>
  Private _pointerGesture As Boolean
  ''' <summary>
  ''' Set while the control is unloaded; no subscriptions, commits or grid content while set.
  ''' </summary>
  Private _suspended As Boolean
  Private _disposed As Boolean
  Private _scene As SceneViewModel
  ''' <summary>
  ''' Bumped on every refresh. Each descriptor captures its value, so an edit made through an
  ''' outdated descriptor is rejected in BeforePropertyEdit.
  ''' </summary>
  Private _descriptorGeneration As Long

  ''' <summary>
  ''' Binds two-way by default, so Target written back here (as CancelPendingEdit does) flows to the
  ''' bound source.
  ''' </summary>
  Public Shared ReadOnly TargetProperty As DependencyProperty =
        DependencyProperty.Register(
            NameOf(Target),
            GetType(Object),
            GetType(PropertyGridControl),
            New FrameworkPropertyMetadata(
                Nothing,
                FrameworkPropertyMetadataOptions.BindsTwoWayByDefault,
                AddressOf OnTargetChanged))

  Public Property Target As Object
    Get
      Return GetValue(TargetProperty)
    End Get
    Set(value As Object)
      SetValue(TargetProperty, value)
    End Set
  End Property

  ''' <summary>
  ''' Commits any pending edit before detaching from the old target, subscribes to the new one only
  ''' while active, and always rebuilds the grid, which clears it when inactive.
  ''' </summary>
  Private Shared Sub OnTargetChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
    Dim ctl = TryCast(d, PropertyGridControl)
    If ctl Is Nothing Then Return
    Dim oldInpc = TryCast(e.OldValue, INotifyPropertyChanged)
    Dim newInpc = TryCast(e.NewValue, INotifyPropertyChanged)
    ctl.UnsubscribeFromTargetChanges(oldInpc)
    If Not ctl._suspended AndAlso Not ctl._disposed Then ctl.SubscribeToTargetChanges(newInpc)
    ctl.RefreshSelectedObject()
  End Sub

  Public Property Scene As SceneViewModel
    Get
      Return _scene
    End Get
    Set(value As SceneViewModel)
      If ReferenceEquals(_scene, value) Then Return
      ' Closes any gesture opened on the old scene before switching: committed normally, cancelled
      ' mid-drag.
      EndInteraction()
      _scene = value
    End Set
  End Property

  Public Sub New()
    InitializeComponent()

    ' Works as a debounce: each target change restarts it, so a commit needs 300 ms with no
    ' further changes.
    _undoTimer = New DispatcherTimer(DispatcherPriority.Background) With {
            .Interval = TimeSpan.FromMilliseconds(300)
        }
    AddHandler _undoTimer.Tick, AddressOf UndoTimer_Tick
    AddHandler Unloaded, AddressOf OnControlUnloaded
    AddHandler Loaded, AddressOf OnControlLoaded
    AddHandler PreviewKeyDown, AddressOf OnEditKeyDown
    AddHandler PreviewMouseDown, AddressOf OnPointerDown
    AddHandler PreviewMouseUp, AddressOf OnPointerUp
    ' handledEventsToo is True, so capture and focus loss are seen even when child editors mark
    ' them handled.
    Me.AddHandler(Mouse.LostMouseCaptureEvent, New MouseEventHandler(AddressOf OnPointerCaptureLost), True)
    Me.AddHandler(Keyboard.LostKeyboardFocusEvent, New KeyboardFocusChangedEventHandler(AddressOf OnEditorFocusLost), True)
  End Sub

  Public Event PropertyValueChanging As Action(Of Object, PropertyDescriptor)

  Private Sub SubscribeToTargetChanges(newTarget As INotifyPropertyChanged)
    ' Reassigning the same target does nothing, which prevents a duplicate handler.
    If ReferenceEquals(_targetInpc, newTarget) Then Return
    If _targetInpc IsNot Nothing Then
      RemoveHandler _targetInpc.PropertyChanged, AddressOf Target_PropertyChanged
    End If
    _targetInpc = newTarget
    If _targetInpc IsNot Nothing Then
      AddHandler _targetInpc.PropertyChanged, AddressOf Target_PropertyChanged
    End If
  End Sub

  Private Sub UnsubscribeFromTargetChanges(oldTarget As INotifyPropertyChanged)
    Try
      CommitPendingEdit()
    Finally
      If oldTarget IsNot Nothing Then
        RemoveHandler oldTarget.PropertyChanged, AddressOf Target_PropertyChanged
      End If
      _targetInpc = Nothing
      _undoTimer.Stop()
    End Try
  End Sub

  Private Sub Target_PropertyChanged(sender As Object, e As PropertyChangedEventArgs)
    ' Events from a sender that is no longer Target are ignored.
    If _suspended OrElse _disposed OrElse Not ReferenceEquals(sender, Target) Then Return
    RaiseEvent PropertyValueChanging(Target, Nothing)
    ' A Primitive change rebuilds the grid, which also bumps the generation.
    If e.PropertyName = "Primitive" Then RefreshSelectedObject()
    ' The timer runs only while a gesture is open.
    If Not _gesture.IsCurrent Then Return
    _undoTimer.Stop()
    _undoTimer.Start()
  End Sub

  Private Sub UndoTimer_Tick(sender As Object, e As EventArgs)
    _undoTimer.Stop()
    ' It is not restarted here; pointer-up or focus-loss commits finish the edit instead.
    If _pointerGesture OrElse IsKeyboardFocusWithin Then Return
    CommitPendingEdit()
  End Sub

  ''' <summary>
  ''' Throwing aborts the grid edit. The scene comes from Scene, or else from the window's
  ''' MainViewModelMinimal. Without either, the edit goes ahead with no gesture. A False from Begin
  ''' means another edit is still open.
  ''' </summary>
  Private Sub BeforePropertyEdit(node As SceneNode, generation As Long)
    If _disposed OrElse _suspended Then Throw New InvalidOperationException("The property editor is inactive.")
    If generation <> _descriptorGeneration OrElse Not ReferenceEquals(node, Target) Then
      Throw New InvalidOperationException("The property selection has changed.")
    End If
    Dim shell = TryCast(Window.GetWindow(Me), FrameworkElement)
    Dim vm = TryCast(shell?.DataContext, MainViewModelMinimal)
    Dim activeScene = If(_scene, vm?.Scene)
    If activeScene Is Nothing Then Return
    If node IsNot Nothing Then activeScene.GetWorldMatrix(node)
    If Not _gesture.Begin(activeScene) Then
      Throw New InvalidOperationException("Finish the active edit before changing properties.")
    End If
  End Sub

  Public Sub CommitPendingEdit()
    _undoTimer.Stop()
    ' Nothing commits whatever gesture is open, unlike QueueCommit, which passes an edit id.
    _gesture.Commit(Nothing)
  End Sub

  Public Sub EndInteraction()
    ' A half-finished drag is cancelled, not committed.
    If _pointerGesture Then
      CancelPendingEdit()
      Return
    End If
    CommitPendingEdit()
  End Sub

  Private Sub OnEditKeyDown(sender As Object, e As KeyEventArgs)
    ' Escape is handled only when there is an edit to cancel; otherwise it passes through.
    If e.Key = Key.Escape AndAlso _gesture.IsCurrent Then
      CancelPendingEdit()
      e.Handled = True
    ElseIf e.Key = Key.Enter Then
      QueueCommit()
    End If
  End Sub

  Public Sub CancelPendingEdit()
    _undoTimer.Stop()
    _pointerGesture = False
    _gesture.Cancel(Nothing)
    ' Reassigning Target and refreshing rebuild the grid so it shows the reverted values. The
    ' explicit refresh covers the case where the selected node is already Target and no change
    ' fires.
    If _scene IsNot Nothing AndAlso TypeOf Target Is SceneNode Then Target = _scene.SelectedNode
    RefreshSelectedObject()
  End Sub

  Friend Sub BeginPointerGesture()
    _pointerGesture = True
    _undoTimer.Stop()
  End Sub

  Friend Sub EndPointerGesture(canceled As Boolean)
    ' Returns at once when no drag is in progress.
    If Not _pointerGesture Then Return
    _pointerGesture = False
    If canceled Then CancelPendingEdit() Else QueueCommit()
  End Sub

  Private Sub OnPointerDown(sender As Object, e As MouseButtonEventArgs)
    If e.ChangedButton = MouseButton.Left Then BeginPointerGesture()
  End Sub

  Private Sub OnPointerUp(sender As Object, e As MouseButtonEventArgs)
    If e.ChangedButton = MouseButton.Left Then EndPointerGesture(False)
  End Sub

  Private Sub OnPointerCaptureLost(sender As Object, e As MouseEventArgs)
    ' Capture lost with the button still pressed counts as cancelled; after release it counts as
    ' finished and queues a commit.
    If _pointerGesture Then EndPointerGesture(Mouse.LeftButton = MouseButtonState.Pressed)
  End Sub

  Private Sub OnEditorFocusLost(sender As Object, e As KeyboardFocusChangedEventArgs)
    QueueCommit(True)
  End Sub

  ''' <summary>
  ''' Captures the edit id now and commits it at Background priority, after pending binding updates.
  ''' All conditions are checked again when it runs. requireFocusOutside skips the commit when focus
  ''' only moved between editors inside this control.
  ''' </summary>
  Private Sub QueueCommit(Optional requireFocusOutside As Boolean = False)
    Dim editId = _gesture.EditId
    Dispatcher.BeginInvoke(Sub()
                             If _disposed OrElse _suspended OrElse _pointerGesture OrElse
                             (requireFocusOutside AndAlso IsKeyboardFocusWithin) Then
                               Return
                             End If
                             _gesture.Commit(editId)
                           End Sub, DispatcherPriority.Background)
  End Sub

  Private Sub OnControlUnloaded(sender As Object, e As RoutedEventArgs)
    Try
      EndInteraction()
    Finally
      _pointerGesture = False
      _suspended = True
      If _targetInpc IsNot Nothing Then RemoveHandler _targetInpc.PropertyChanged, AddressOf Target_PropertyChanged
      _targetInpc = Nothing
      Dim editorGrid = TryCast(FindName("Grid"), PropertyGrid)
      If editorGrid IsNot Nothing Then editorGrid.SelectedObject = Nothing
    End Try
  End Sub

  Private Sub OnControlLoaded(sender As Object, e As RoutedEventArgs)
    If _disposed Then Return
    _suspended = False
    ' Resubscribes to whatever Target is now, which may have changed while the control was
    ' unloaded.
    SubscribeToTargetChanges(TryCast(Target, INotifyPropertyChanged))
    RefreshSelectedObject()
  End Sub

  ''' <summary>
  ''' Reuses the unload path, then marks the control disposed. Clearing Target afterwards triggers
  ''' OnTargetChanged, which no longer subscribes and leaves the grid empty.
  ''' </summary>
  Public Sub Dispose() Implements IDisposable.Dispose
    If _disposed Then Return
    Try
      OnControlUnloaded(Me, New RoutedEventArgs())
    Finally
      _disposed = True
      _undoTimer.Stop()
      RemoveHandler _undoTimer.Tick, AddressOf UndoTimer_Tick
      _scene = Nothing
      Target = Nothing
    End Try
  End Sub

  Private Sub RefreshSelectedObject()
    ' Bumped even when the grid is missing, so older descriptors are always invalidated.
    _descriptorGeneration += 1
    Dim editorGrid = TryCast(FindName("Grid"), PropertyGrid)
    If editorGrid Is Nothing Then Return
    If _suspended OrElse _disposed Then
      editorGrid.SelectedObject = Nothing
      Return
    End If
    Dim node = TryCast(Target, SceneNode)
    If node IsNot Nothing Then
      Dim generation = _descriptorGeneration
      editorGrid.SelectedObject = New SceneNodeDynamicDescriptor(node,
                                                          Sub() BeforePropertyEdit(node, generation))
      Return
    End If
    editorGrid.SelectedObject = Target
  End Sub

  Private Sub SingleUpDown_PreviewKeyDown(sender As Object, e As KeyEventArgs)
    If e.Key = Key.Enter Then
      Dim updown = TryCast(sender, Xceed.Wpf.Toolkit.SingleUpDown)
      If updown IsNot Nothing Then
        Dim bindingExpression = updown.GetBindingExpression(Xceed.Wpf.Toolkit.SingleUpDown.ValueProperty)
        ' The typed text is pushed to the source before committing, so the committed edit includes
        ' it.
        bindingExpression?.UpdateSource()
        CommitPendingEdit()
        e.Handled = True
      End If
    End If
  End Sub

  Private Sub SingleUpDown_LostKeyboardFocus(sender As Object, e As KeyboardFocusChangedEventArgs)
    Dim updown = TryCast(sender, Xceed.Wpf.Toolkit.SingleUpDown)
    If updown IsNot Nothing Then
      Dim bindingExpression = updown.GetBindingExpression(Xceed.Wpf.Toolkit.SingleUpDown.ValueProperty)
      ' Pushes the value when focus leaves, so the focus-loss commit sees it.
      bindingExpression?.UpdateSource()
    End If
  End Sub

  Private Sub SingleUpDown_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Object))
    Dim updown = TryCast(sender, Xceed.Wpf.Toolkit.SingleUpDown)
    If updown IsNot Nothing Then
      Dim bindingExpression = updown.GetBindingExpression(Xceed.Wpf.Toolkit.SingleUpDown.ValueProperty)
      ' Each spin step reaches the target at once, restarting the debounce timer.
      bindingExpression?.UpdateSource()
    End If
  End Sub

End Class
End Namespace
