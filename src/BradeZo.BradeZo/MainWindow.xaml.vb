' Hosts the editor's main window: it places a property grid and an SDF viewport into XAML hosts,
' binds them to the main view model and its scene view model, and keeps the selection in step
' across the tree view, property grid and viewport. A scene change sets a pending flag and
' restarts a 33 ms debounce timer. The tick compiles the scene on a background task and uploads
' the result to the viewport, but only if a version counter and a cancellation token show that no
' newer build or reattachment has happened since. A gizmo drag is wrapped in one scene edit,
' opened with BeginEdit and closed with CommitEdit or CancelEdit using a stored edit id. Keyboard
' shortcuts map to view model commands, and closing tears down handlers, timers and the pending
' build once the view model has accepted the close.
Imports System.Numerics
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Shapes
Imports System.Windows.Threading
Imports System.Threading
Imports BradeZo.BradeZo.Core.Scene.SceneGraph
Imports Microsoft.Extensions.DependencyInjection
Imports Microsoft.Extensions.Logging
Imports BradeZo.BradeZo.Core.SDF.Evaluation
Imports BradeZo.BradeZo.Core.Viewport.Controls
Imports BradeZo.BradeZo.ViewModels
Imports BradeZo.BradeZo.Views.PropertyPanels


Partial Public Class MainWindow
    Inherits Window

    ''' <summary>
    ''' Created in the constructor only when the XAML has a ViewportHost border, so every handler
    ''' must cope with it being Nothing.
    ''' </summary>
    Private _viewport As SdfViewportControl
    ''' <summary>
    ''' Pointer position relative to the tree view at left-button down; MouseMove compares against
    ''' it to decide when a drag begins.
    ''' </summary>
    Private _dragStartPoint As Point
    ''' <summary>
    ''' Tree node under the pointer at left-button down, or Nothing when the press was not on an
    ''' item, in which case no drag starts.
    ''' </summary>
    Private _draggedNode As SceneNode
    Private _dropLine As Line
    ''' <summary>
    ''' Created once in the constructor; AttachViewModel and the selection handlers keep its Scene
    ''' and Target in step with the attached scene.
    ''' </summary>
    Private _propertyGrid As PropertyGridControl
    ' Drag-create tracking
    Private _isDragCreate As Boolean
    ''' <summary>
    ''' Viewport-relative position where a drag-create press began.
    ''' </summary>
    Private _dragStart As Point
    ''' <summary>
    ''' One-shot debounce timer for scene rebuilds: each tick stops it. Structure changes restart
    ''' it, so a build runs 33 ms after the last change in a burst.
    ''' </summary>
    Private ReadOnly _updateTimer As New DispatcherTimer(DispatcherPriority.Input) With {
        .Interval = TimeSpan.FromMilliseconds(33)
    }
    ''' <summary>
    ''' Set by every rebuild source and cleared by the tick before it builds; a tick that finds it
    ''' False does nothing.
    ''' </summary>
    Private _pendingSceneUpdate As Boolean
    ''' <summary>
    ''' Fires once a minute at Background priority so autosave yields to input and rendering;
    ''' started in Window_Loaded and stopped in OnClosed.
    ''' </summary>
    Private ReadOnly _autosaveTimer As New DispatcherTimer(DispatcherPriority.Background) With {
        .Interval = TimeSpan.FromMinutes(1)
    }
    ''' <summary>
    ''' Token source for the compile in flight; each new build cancels and replaces it.
    ''' </summary>
    Private _buildCts As CancellationTokenSource
    ''' <summary>
    ''' Bumped on every build start, on every reattachment and on close. A finished build is applied
    ''' only while its captured value still matches, so late results are dropped even if
    ''' cancellation arrives too late.
    ''' </summary>
    Private _buildVersion As Integer
    ''' <summary>
    ''' Guid.Empty means no gizmo edit is open; completion ignores events while it is empty.
    ''' </summary>
    Private _transformEditId As Guid
    ''' <summary>
    ''' Most recently applied compile result; viewport pick hits evaluate it to find which primitive
    ''' was hit, and picks do nothing until the first build lands.
    ''' </summary>
    Private _compiledScene As CompiledScene
    Private _attachedViewModel As MainViewModelMinimal
    ''' <summary>
    ''' Scene the window is currently subscribed to; event handlers compare the sender with it to
    ''' ignore a scene that has been detached.
    ''' </summary>
    Private _attachedScene As SceneViewModel
    ''' <summary>
    ''' Scene on which the open gizmo edit began, kept apart from the attached scene so completion
    ''' commits or cancels on that same scene.
    ''' </summary>
    Private _transformEditScene As SceneViewModel
    ''' <summary>
    ''' Set first in OnClosed; handlers and timers check it so nothing schedules builds or touches
    ''' the tree once teardown starts.
    ''' </summary>
    Private _closed As Boolean
    Private _keyboardBinding As ViewportKeyboardBinding
    ''' <summary>
    ''' At most one preview window; its Closed handler resets this so the next click creates a fresh
    ''' one.
    ''' </summary>
    Private _uiPrototype As Views.Editor.UiPrototypeWindow

    ''' <summary>
    ''' The base call runs first so other Closing handlers can cancel. Only when the close is still
    ''' going ahead are interactions ended and the view model asked to close the document; if it
    ''' returns False the close is cancelled.
    ''' </summary>
    Protected Overrides Sub OnClosing(e As System.ComponentModel.CancelEventArgs)
        MyBase.OnClosing(e)
        If Not e.Cancel Then
            EndActiveInteractions()
            Dim viewModel = TryCast(DataContext, MainViewModelMinimal)
            If viewModel IsNot Nothing AndAlso Not viewModel.TryCloseDocument() Then e.Cancel = True
        End If
    End Sub

    ''' <summary>
    ''' DataContext is set before the view model is attached, and at that point neither the grid nor
    ''' the viewport exists yet. AttachViewModel therefore only hooks events and schedules a build,
    ''' and the grid's Scene is assigned here explicitly. DataContextChanged is hooked last so the
    ''' initial assignment is not attached a second time. Any failure shows a message box and leaves
    ''' the window partly set up.
    ''' </summary>
    Public Sub New()
        Try
            InitializeComponent()
            SetupViewModel()
            HookViewportAndEvents()
            ' Initialize PropertyGridControl ONCE
            _propertyGrid = New PropertyGridControl()
            _propertyGrid.Scene = _attachedScene
            ' Place PropertyGridControl in the XAML's Grid
            Dim propertyGridHost = TryCast(FindName("PropertyGridHost"), Grid)
            If propertyGridHost IsNot Nothing Then
                ' Clearing first leaves the host holding only this grid.
                propertyGridHost.Children.Clear()
                propertyGridHost.Children.Add(_propertyGrid)
            End If
            ' Place SdfViewportControl in the XAML's Border
            Dim viewportHost = TryCast(FindName("ViewportHost"), Border)
            If viewportHost IsNot Nothing Then
                _viewport = New SdfViewportControl()
                viewportHost.Child = _viewport
                ' Translate is the starting mode, the same one the Move button selects.
                _viewport.SetGizmoMode(BradeZo.Core.Viewport.Gizmos.TransformGizmo.GizmoMode.Translate)
                AddHandler _viewport.ViewportPickHit, AddressOf OnViewportPickHit
                AddHandler _viewport.ViewportPrimitivePicked, AddressOf OnViewportPrimitivePicked
                AddHandler _viewport.NodeTransformChanged, AddressOf OnNodeTransformChanged
                AddHandler _viewport.TransformEditStarted, AddressOf OnTransformEditStarted
                AddHandler _viewport.TransformEditCompleted, AddressOf OnTransformEditCompleted
                AddHandler _viewport.TransformDiagnostic, AddressOf OnTransformDiagnostic
                ' The lambdas are read on demand, so the binding always sees the scene attached
                ' now. It is enabled only before close and while no gizmo drag is running.
                _keyboardBinding = New ViewportKeyboardBinding(
                    _viewport,
                    Function() _attachedScene,
                    Function() Not _closed AndAlso Not _viewport.IsTransformDragging,
                    AddressOf OnTransformDiagnostic,
                    Nothing)
            End If
            AddHandler _updateTimer.Tick, AddressOf UpdateTimer_Tick
            AddHandler DataContextChanged, AddressOf OnEditorDataContextChanged
        Catch ex As Exception
            MessageBox.Show($"Failed to initialize main window: {ex.Message}", "Initialization Error", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Depth-first search in pre-order that also looks beneath a match, so nested matches are
    ''' included. Returns an empty list for a Nothing root.
    ''' </summary>
    Private Shared Function FindVisualChildren(Of T As DependencyObject)(depObj As DependencyObject) As List(Of T)
        Dim result As New List(Of T)()
        If depObj Is Nothing Then Return result
        For i As Integer = 0 To VisualTreeHelper.GetChildrenCount(depObj) - 1
            Dim child = VisualTreeHelper.GetChild(depObj, i)
            If TypeOf child Is T Then result.Add(CType(child, T))
            result.AddRange(FindVisualChildren(Of T)(child))
        Next
        Return result
    End Function

    ''' <summary>
    ''' Resolves the view model from the application's service provider and falls back to a new
    ''' instance when no provider or registration exists or when resolution throws, so DataContext
    ''' is always set.
    ''' </summary>
    Private Sub SetupViewModel()
        Try
            Dim viewModel = TryCast(Application.Current, Application)?.
                                ServiceProvider?.
                                GetService(Of MainViewModelMinimal)()

            If viewModel Is Nothing Then
                viewModel = New MainViewModelMinimal()
            End If

            DataContext = viewModel
        Catch ex As Exception
            DataContext = New MainViewModelMinimal()
        End Try
    End Sub

    Private Sub OnResetCameraRequested()
        _viewport?.ResetCamera(True)
    End Sub

    Private Sub HookViewportAndEvents()
        AttachViewModel(TryCast(DataContext, MainViewModelMinimal))
    End Sub

    ''' <summary>
    ''' Ignored after close because OnClosed detaches everything itself.
    ''' </summary>
    Private Sub OnEditorDataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs)
        If _closed Then Return
        AttachViewModel(TryCast(e.NewValue, MainViewModelMinimal))
    End Sub

    ''' <summary>
    ''' When the same view model swaps its Scene, reattaching is needed: the early-return check in
    ''' AttachViewModel passes because the scene reference differs.
    ''' </summary>
    Private Sub OnMainViewModelChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        If e.PropertyName = NameOf(MainViewModelMinimal.Scene) AndAlso Not _closed Then AttachViewModel(_attachedViewModel)
    End Sub

    ''' <summary>
    ''' Returns early only when both the view model and its scene are the same references as before.
    ''' Otherwise it invalidates the running build, cancels keyboard and gizmo interactions that
    ''' belong to the old scene, moves every subscription to the new objects, syncs the grid and
    ''' viewport selection and schedules a rebuild. Example: same view model, scene A replaced by B:
    ''' handlers leave A, join B, and a build of B follows 33 ms later.
    ''' </summary>
    Private Sub AttachViewModel(vm As MainViewModelMinimal)
        If ReferenceEquals(vm, _attachedViewModel) AndAlso ReferenceEquals(If(vm Is Nothing, Nothing, vm.Scene), _attachedScene) Then Return
        ' Bumping the version, not just cancelling, keeps a build that is already past its
        ' cancellation check from overwriting the viewport with the old scene.
        _buildVersion += 1
        _buildCts?.Cancel()
        _keyboardBinding?.Cancel()
        _viewport?.CancelTransformEdit()
        If _attachedScene IsNot Nothing Then
            RemoveHandler _attachedScene.SceneStructureChanged, AddressOf OnSceneStructureChanged
            RemoveHandler _attachedScene.PropertyChanged, AddressOf OnSceneViewModelPropertyChanged
        End If
        If _attachedViewModel IsNot Nothing Then
            RemoveHandler _attachedViewModel.PropertyChanged, AddressOf OnMainViewModelChanged
            RemoveHandler _attachedViewModel.ResetCameraRequested, AddressOf OnResetCameraRequested
        End If
        _attachedViewModel = vm
        _attachedScene = If(vm Is Nothing, Nothing, vm.Scene)
        If vm IsNot Nothing Then
            AddHandler vm.PropertyChanged, AddressOf OnMainViewModelChanged
            AddHandler vm.ResetCameraRequested, AddressOf OnResetCameraRequested
            ' A non-Nothing view model is expected to carry a non-Nothing Scene here.
            AddHandler vm.Scene.SceneStructureChanged, AddressOf OnSceneStructureChanged
            AddHandler vm.Scene.PropertyChanged, AddressOf OnSceneViewModelPropertyChanged
        End If
        If _propertyGrid IsNot Nothing Then
            _propertyGrid.Scene = _attachedScene
            _propertyGrid.Target = If(_attachedScene Is Nothing, Nothing, _attachedScene.SelectedNode)
        End If
        _viewport?.SetSelectedNode(If(_attachedScene Is Nothing, Nothing, _attachedScene.SelectedNode))
        ' During close the detach still runs, but no rebuild is scheduled.
        If _closed Then Return
        _pendingSceneUpdate = True
        ' Stopping and starting restarts the full interval, which is what makes the timer a
        ' debounce rather than a fixed-rate poll.
        _updateTimer.Stop()
        _updateTimer.Start()
    End Sub

    ''' <summary>
    ''' Depth-first search that returns the first SdfViewportControl found and does not look below
    ''' it.
    ''' </summary>
    Private Function FindViewport(root As DependencyObject) As SdfViewportControl
        If root Is Nothing Then Return Nothing

        For i As Integer = 0 To VisualTreeHelper.GetChildrenCount(root) - 1
            Dim child = VisualTreeHelper.GetChild(root, i)
            If TypeOf child Is SdfViewportControl Then
                Return CType(child, SdfViewportControl)
            Else
                Dim result = FindViewport(child)
                If result IsNot Nothing Then
                    Return result
                End If
            End If
        Next

        Return Nothing
    End Function

    Private Sub OnSceneStructureChanged(sender As Object, e As EventArgs)
        ' Events from a scene that has since been detached are ignored.
        If _closed OrElse Not Object.ReferenceEquals(sender, _attachedScene) Then Return
        _pendingSceneUpdate = True
        _updateTimer.Stop()
        _updateTimer.Start()
    End Sub

    Private Sub OnSceneViewModelPropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        If _closed OrElse Not Object.ReferenceEquals(sender, _attachedScene) Then Return
        ' Only selection changes matter here; structure edits arrive through
        ' SceneStructureChanged.
        If e.PropertyName <> NameOf(SceneViewModel.SelectedNode) Then Return

        Dim vm = TryCast(sender, SceneViewModel)
        If vm IsNot Nothing AndAlso vm.SelectedNode IsNot Nothing Then
            ' Tree selection is deferred to Background priority so it runs after pending
            ' higher-priority dispatcher work such as layout of newly bound items.
            Dispatcher.BeginInvoke(Sub() TrySelectNodeInTreeView(vm.SelectedNode), DispatcherPriority.Background)

            ' --- Update PropertyGridControl ---
            If _propertyGrid IsNot Nothing Then
                _propertyGrid.Target = vm.SelectedNode
            End If

            ' --- Update Viewport gizmo/selection ---
            If _viewport IsNot Nothing Then
                _viewport.SetSelectedNode(vm.SelectedNode)
            End If
        Else
            ' A cleared selection empties the property grid and removes the gizmo target.
            If _propertyGrid IsNot Nothing Then
                _propertyGrid.Target = Nothing
            End If
            If _viewport IsNot Nothing Then
                _viewport.SetSelectedNode(Nothing)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Because this runs deferred, it first checks that the node is still the scene's selection and
    ''' drops stale requests. It expands every realized item so nested containers exist, then
    ''' selects. If the container is still not realized, it retries once at ContextIdle after
    ''' another layout pass.
    ''' </summary>
    Private Sub TrySelectNodeInTreeView(nodeToSelect As SceneNode)
        If _closed OrElse Not Object.ReferenceEquals(nodeToSelect, _attachedScene?.SelectedNode) Then Return
        Dim treeView = TryCast(FindName("SceneTreeView"), TreeView)

        If treeView IsNot Nothing AndAlso nodeToSelect IsNot Nothing Then
            ' A layout pass generates containers for the top-level items before ContainerFromIndex
            ' is queried.
            treeView.UpdateLayout()
            ExpandAllTreeViewItems(treeView)

            If Not SelectTreeViewItemRecursive(treeView, nodeToSelect) Then
                Dispatcher.BeginInvoke(Sub()
                                           treeView.UpdateLayout()
                                           SelectTreeViewItemRecursive(treeView, nodeToSelect)
                                       End Sub, DispatcherPriority.ContextIdle)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Only items whose containers are already generated are expanded; indexes with no container
    ''' are skipped.
    ''' </summary>
    Private Sub ExpandAllTreeViewItems(treeView As TreeView)
        For i As Integer = 0 To treeView.Items.Count - 1
            Dim item = TryCast(treeView.ItemContainerGenerator.ContainerFromIndex(i), TreeViewItem)
            If item IsNot Nothing Then
                ExpandTreeViewItemRecursive(item)
            End If
        Next
    End Sub

    ''' <summary>
    ''' The layout pass after expanding generates this item's child containers so the loop below can
    ''' reach them.
    ''' </summary>
    Private Sub ExpandTreeViewItemRecursive(item As TreeViewItem)
        If item Is Nothing Then Return

        item.IsExpanded = True
        item.UpdateLayout()

        For i As Integer = 0 To item.Items.Count - 1
            Dim childItem = TryCast(item.ItemContainerGenerator.ContainerFromIndex(i), TreeViewItem)
            If childItem IsNot Nothing Then
                ExpandTreeViewItemRecursive(childItem)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Matches by data item reference, level by level. If a match has no generated container, the
    ''' search goes on into that index's children and later siblings instead of failing.
    ''' </summary>
    Private Function SelectTreeViewItemRecursive(parentControl As ItemsControl, nodeToSelect As SceneNode) As Boolean
        If parentControl Is Nothing OrElse nodeToSelect Is Nothing Then Return False

        For i As Integer = 0 To parentControl.Items.Count - 1
            ' Check if the current STATIC item (data object) matches the node we're looking for.
            If Object.ReferenceEquals(parentControl.Items(i), nodeToSelect) Then
                Dim tvi = TryCast(parentControl.ItemContainerGenerator.ContainerFromIndex(i), TreeViewItem)

                If tvi IsNot Nothing Then
                    Dim parentTreeView As TreeView = FindParentTreeView(tvi)

                    ' CRASH FIX: Temporarily disable selection change events to prevent reentrant crash.
                    If parentTreeView IsNot Nothing Then
                        ' Setting IsSelected raises SelectedItemChanged, whose handler writes
                        ' SelectedNode back into the scene and would start this selection path
                        ' again; unhooking around the change prevents that re-entry.
                        RemoveHandler parentTreeView.SelectedItemChanged, AddressOf SceneTreeView_SelectedItemChanged
                    End If

                    Try
                        ' Select and focus the matching item.
                        tvi.IsSelected = True
                        tvi.Focus()
                        tvi.BringIntoView()
                    Finally
                        ' Always re-add the event handler.
                        If parentTreeView IsNot Nothing Then
                            AddHandler parentTreeView.SelectedItemChanged, AddressOf SceneTreeView_SelectedItemChanged
                        End If
                    End Try

                    Return True
                End If
            End If

            ' Recurse into children.
            Dim tviChild = TryCast(parentControl.ItemContainerGenerator.ContainerFromIndex(i), TreeViewItem)
            ' Recursion only enters realized containers that have children.
            If tviChild IsNot Nothing AndAlso tviChild.Items.Count > 0 Then
                If SelectTreeViewItemRecursive(tviChild, nodeToSelect) Then
                    Return True
                End If
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' Walks visual ancestors upward and returns the nearest TreeView, or Nothing if the item is
    ''' not inside one.
    ''' </summary>
    Private Function FindParentTreeView(item As TreeViewItem) As TreeView
        Dim parent As DependencyObject = VisualTreeHelper.GetParent(item)

        While parent IsNot Nothing
            Dim treeView = TryCast(parent, TreeView)
            If treeView IsNot Nothing Then
                Return treeView
            End If

            parent = VisualTreeHelper.GetParent(parent)
        End While

        Return Nothing
    End Function

    Private Sub UpdateTimer_Tick(sender As Object, e As EventArgs)
        ' Stopping makes each tick one-shot. The flag is cleared before the build starts, so
        ' changes made during the build schedule another one.
        _updateTimer.Stop()
        If _closed OrElse Not _pendingSceneUpdate Then Return
        _pendingSceneUpdate = False
        StartAsyncSceneBuild()
    End Sub

    ' Routed pick from viewport -> select corresponding node in editor
    Private Sub OnViewportPickHit(hitPos As Vector3, hitNormal As Vector3, success As Boolean)
        Dim vm = TryCast(DataContext, MainViewModelMinimal)

        If vm Is Nothing OrElse vm.Scene Is Nothing Then
            Return
        End If

        If Not success Then
            vm.StatusText = "Pick: no hit"
            Return
        End If

        If _compiledScene Is Nothing Then
            Return
        End If

        Dim sample As SurfaceSample = _compiledScene.Evaluate(hitPos)
        If sample.PrimitiveId >= 0 AndAlso sample.PrimitiveId < _compiledScene.PrimitiveNodeIds.Count Then
            Dim node As SceneNode = FindNodeById(vm.Scene.RootNodes, _compiledScene.PrimitiveNodeIds(sample.PrimitiveId))

            If node IsNot Nothing Then
                vm.Scene.SelectedNode = node
                vm.StatusText = "Picked: " & node.Name
            End If
        End If
    End Sub

    ''' <summary>
    ''' Pushes the tree's selection into the scene, which raises SelectedNode's change and so also
    ''' updates the viewport and the deferred tree selection. A Nothing new value, such as a cleared
    ''' selection, is ignored, so the scene keeps its current node.
    ''' </summary>
    Private Sub SceneTreeView_SelectedItemChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Object))
        Dim vm = TryCast(Me.DataContext, MainViewModelMinimal)

        If vm IsNot Nothing Then
            Dim sceneVm = vm.Scene
            If sceneVm IsNot Nothing Then
                Dim selectedNode As SceneNode = TryCast(e.NewValue, SceneNode)

                If selectedNode IsNot Nothing Then
                    sceneVm.SelectedNode = selectedNode
                    vm.StatusText = "Selected: " & selectedNode.Name

                    ' --- Update PropertyGridControl ---
                    If _propertyGrid IsNot Nothing Then
                        _propertyGrid.Target = selectedNode
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Public entry that selects a node through the realized-container search below, with no
    ''' stale-selection check and no handler unhooking.
    ''' </summary>
    Public Sub UpdateTreeViewSelection(nodeToSelect As SceneNode)
        Dim treeView = TryCast(FindName("SceneTreeView"), TreeView)

        If treeView IsNot Nothing AndAlso nodeToSelect IsNot Nothing Then
            SelectTreeViewItem(treeView, nodeToSelect)
        End If
    End Sub

    ''' <summary>
    ''' Returns False at once if this level's containers cannot be generated even after a layout
    ''' pass. Otherwise it looks for each item's container, expands items that have children, and
    ''' recurses into them depth-first until the node is found.
    ''' </summary>
    Private Function SelectTreeViewItem(tree As ItemsControl, nodeToSelect As SceneNode) As Boolean
        If tree.ItemContainerGenerator.Status <> System.Windows.Controls.Primitives.GeneratorStatus.ContainersGenerated Then
            ' If not generated, try to generate containers
            tree.UpdateLayout()
            If tree.ItemContainerGenerator.Status <> System.Windows.Controls.Primitives.GeneratorStatus.ContainersGenerated Then
                ' If still not generated, cannot select right now
                Return False
            End If
        End If
        For i As Integer = 0 To tree.Items.Count - 1
            Dim node = tree.Items(i)
            Dim tvi As TreeViewItem = Nothing
            ' Up to three attempts, with a layout pass and a 1 ms pause between them, to obtain a
            ' container that is not yet realized.
            For retry As Integer = 0 To 2
                tvi = TryCast(tree.ItemContainerGenerator.ContainerFromIndex(i), TreeViewItem)
                If tvi IsNot Nothing Then Exit For
                tree.UpdateLayout()
                Thread.Sleep(1)
            Next
            If tvi IsNot Nothing Then
                If ReferenceEquals(node, nodeToSelect) Then
                    tvi.IsSelected = True
                    tvi.Focus()
                    tvi.BringIntoView()
                    ' After the item takes focus, the enclosing tree view is focused as well.
                    Dim tv As TreeView = FindTreeViewParent(tvi)
                    If tv IsNot Nothing Then
                        tv.Focus()
                    End If
                    Return True
                Else
                    ' Expanding and laying out first generates the child containers the recursive
                    ' call needs.
                    If tvi.Items.Count > 0 AndAlso Not tvi.IsExpanded Then
                        tvi.IsExpanded = True
                        tvi.UpdateLayout()
                    End If
                    If SelectTreeViewItem(tvi, nodeToSelect) Then
                        Return True
                    End If
                End If
            End If
        Next
        Return False
    End Function

    Private Function FindTreeViewParent(item As TreeViewItem) As TreeView
        Dim parent As DependencyObject = VisualTreeHelper.GetParent(item)
        While parent IsNot Nothing
            Dim tv = TryCast(parent, TreeView)
            If tv IsNot Nothing Then
                Return tv
            End If
            parent = VisualTreeHelper.GetParent(parent)
        End While
        Return Nothing
    End Function

    Private Sub SceneTreeView_PreviewMouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        _dragStartPoint = e.GetPosition(SceneTreeView)
        ' Nothing when the press was not on a tree item, which keeps MouseMove from starting a
        ' drag.
        _draggedNode = FindTreeViewItemData(TryCast(e.OriginalSource, DependencyObject))
    End Sub
    ''' <summary>
    ''' A drag begins only once the pointer has moved at least the system minimum drag distance on
    ''' either axis with the left button still down. DoDragDrop blocks until the drop finishes and
    ''' offers both Copy and Move.
    ''' </summary>
    Private Sub SceneTreeView_MouseMove(sender As Object, e As MouseEventArgs)
        If e.LeftButton <> MouseButtonState.Pressed Then
            ClearDropCue()
            Return
        End If
        ' Begin drag if threshold exceeded
        If Me._draggedNode IsNot Nothing Then
            Dim currentPosition As Point = e.GetPosition(SceneTreeView)
            If Math.Abs(currentPosition.X - _dragStartPoint.X) >= SystemParameters.MinimumHorizontalDragDistance OrElse
                Math.Abs(currentPosition.Y - _dragStartPoint.Y) >= SystemParameters.MinimumVerticalDragDistance Then
                Dim dragDropEffect = DragDropEffects.Copy Or DragDropEffects.Move
                Dim dragData As New DataObject(GetType(SceneNode), Me._draggedNode)
                DragDrop.DoDragDrop(SceneTreeView, dragData, dragDropEffect)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Holding Ctrl at drop time duplicates the dragged node, otherwise it is moved. Dropping
    ''' anywhere other than an item targets the first root node, which therefore must exist. Any
    ''' exception from the hierarchy edit, including an empty root list, ends up in the status text,
    ''' and the drop cue is always cleared.
    ''' </summary>
    Private Sub SceneTreeView_Drop(sender As Object, e As DragEventArgs)
        Try

            Dim droppedData As SceneNode = TryCast(e.Data.GetData(GetType(SceneNode)), SceneNode)
            If droppedData Is Nothing Then
                Return
            End If
            Dim vm = TryCast(DataContext, MainViewModelMinimal)
            If vm Is Nothing Then
                Return
            End If
            Dim targetItem = TryCast(e.OriginalSource, DependencyObject)
            Dim targetNode = FindTreeViewItemData(targetItem)
            Dim isCopy = (Keyboard.Modifiers And ModifierKeys.Control) = ModifierKeys.Control
            If targetNode Is Nothing Then
                If isCopy Then
                    vm.Scene.DuplicateToParent(droppedData, vm.Scene.RootNodes(0))
                Else
                    vm.Scene.MoveNode(droppedData, vm.Scene.RootNodes(0), -1, True)
                End If
            Else
                Dim oldParent = If(vm.Scene.GetParent(targetNode), vm.Scene.RootNodes(0))
                If isCopy Then
                    vm.Scene.DuplicateToParent(droppedData, targetNode)
                Else
                    vm.Scene.MoveNode(droppedData, targetNode, -1, True)
                End If
            End If
        Catch ex As Exception
            Dim vm = TryCast(DataContext, MainViewModelMinimal)
            If vm IsNot Nothing Then vm.StatusText = "Hierarchy edit failed: " & ex.Message
        Finally
            ClearDropCue()
        End Try
    End Sub
    ''' <summary>
    ''' Returns Nothing while containers are still being generated instead of querying the generator
    ''' mid-generation.
    ''' </summary>
    Private Function FindContainerFromItem(tree As ItemsControl, dataItem As Object) As TreeViewItem
        ' Only call ContainerFromItem if containers are generated
        If tree.ItemContainerGenerator.Status <> System.Windows.Controls.Primitives.GeneratorStatus.ContainersGenerated Then
            Return Nothing
        End If
        Return TryCast(tree.ItemContainerGenerator.ContainerFromItem(dataItem), TreeViewItem)
    End Function
    ''' <summary>
    ''' Re-evaluates Ctrl on every move so the cursor shows the same copy-or-move choice that Drop
    ''' will make; any other data shows no effect.
    ''' </summary>
    Private Sub SceneTreeView_DragOver(sender As Object, e As DragEventArgs)
        e.Effects = DragDropEffects.None
        If e.Data.GetDataPresent(GetType(SceneNode)) Then
            e.Effects = If((Keyboard.Modifiers And ModifierKeys.Control) = ModifierKeys.Control, DragDropEffects.Copy, DragDropEffects.Move)
            e.Handled = True
            Return
        End If
    End Sub
    Private Sub SceneTreeView_DragLeave(sender As Object, e As DragEventArgs)
        ClearDropCue()
    End Sub
    Private Sub ShowDropLine(tvi As TreeViewItem, above As Boolean)
        ClearDropCue()
    End Sub
    Private Function GetItemsHostPanel(tree As TreeView) As Panel
        Return Nothing
    End Function
    ''' <summary>
    ''' Y offset of the element's top-left corner in the coordinate space of relativeTo.
    ''' </summary>
    Private Function GetRelativeY(element As FrameworkElement, relativeTo As Visual) As Double
        Dim p As Point = element.TransformToVisual(relativeTo).Transform(New Point(0, 0))
        Return p.Y
    End Function
    Private Sub ClearDropCue()
    End Sub
    ''' <summary>
    ''' Walks up from the hit element to the nearest TreeViewItem and returns its DataContext as a
    ''' SceneNode. It stops at the first item, so nested rows resolve to the innermost node, and
    ''' returns Nothing when there is no item or the data is not a SceneNode.
    ''' </summary>
    Private Function FindTreeViewItemData(d As DependencyObject) As SceneNode
        While d IsNot Nothing
            Dim item = TryCast(d, TreeViewItem)
            If item IsNot Nothing Then
                Return TryCast(item.DataContext, SceneNode)
            End If
            d = VisualTreeHelper.GetParent(d)
        End While
        Return Nothing
    End Function
    ''' <summary>
    ''' Preset buttons here only report the click in the status bar.
    ''' </summary>
    Private Sub SpherePreset_Click(sender As Object, e As RoutedEventArgs)
        Dim vm = TryCast(Me.DataContext, MainViewModelMinimal)
        If vm IsNot Nothing Then vm.StatusText = "Sphere preset clicked"
    End Sub
    Private Sub BoxPreset_Click(sender As Object, e As RoutedEventArgs)
        Dim vm = TryCast(Me.DataContext, MainViewModelMinimal)
        If vm IsNot Nothing Then vm.StatusText = "Box preset clicked"
    End Sub
    Private Sub CylinderPreset_Click(sender As Object, e As RoutedEventArgs)
        Dim vm = TryCast(Me.DataContext, MainViewModelMinimal)
        If vm IsNot Nothing Then vm.StatusText = "Cylinder preset clicked"
    End Sub
    ''' <summary>
    ''' Checked and Unchecked add and remove the same three viewport mouse handlers, so the pair
    ''' must stay balanced to avoid double subscriptions.
    ''' </summary>
    Private Sub DragCreateToggle_Checked(sender As Object, e As RoutedEventArgs)
        Me._isDragCreate = True
        If Me._viewport IsNot Nothing Then
            AddHandler Me._viewport.MouseLeftButtonDown, AddressOf MainViewport_MouseLeftButtonDown
            AddHandler Me._viewport.MouseLeftButtonUp, AddressOf MainViewport_MouseLeftButtonUp
            AddHandler Me._viewport.MouseMove, AddressOf MainViewport_MouseMove
        End If
    End Sub
    Private Sub DragCreateToggle_Unchecked(sender As Object, e As RoutedEventArgs)
        Me._isDragCreate = False
        If Me._viewport IsNot Nothing Then
            RemoveHandler Me._viewport.MouseLeftButtonDown, AddressOf MainViewport_MouseLeftButtonDown
            RemoveHandler Me._viewport.MouseLeftButtonUp, AddressOf MainViewport_MouseLeftButtonUp
            RemoveHandler Me._viewport.MouseMove, AddressOf MainViewport_MouseMove
        End If
    End Sub
    Private Sub MainViewport_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        If Me._isDragCreate AndAlso Me._viewport IsNot Nothing Then
            Me._dragStart = e.GetPosition(Me._viewport)
            ' Capturing the mouse makes sure the button-up arrives even when it is released
            ' outside the viewport.
            Mouse.Capture(Me._viewport)
        End If
    End Sub
    Private Sub MainViewport_MouseMove(sender As Object, e As MouseEventArgs)
        If Me._isDragCreate AndAlso Me._viewport IsNot Nothing AndAlso e.LeftButton = MouseButtonState.Pressed Then
        End If
    End Sub
    Private Sub MainViewport_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs)
        If Me._isDragCreate AndAlso Me._viewport IsNot Nothing Then
            ' Releases the capture taken on button-down.
            Mouse.Capture(Nothing)
            Dim vm = TryCast(Me.DataContext, MainViewModelMinimal)
            If vm IsNot Nothing Then vm.StatusText = "Drag create completed"
        End If
    End Sub

    ' --- Keyboard Shortcuts for Save/Save As/Undo/Redo ---

    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs)
        ' Each handler is removed before it is added, so a second Loaded event still leaves
        ' exactly one subscription.
        TryCast(DataContext, MainViewModelMinimal)?.AnnounceRecovery()
        RemoveHandler _autosaveTimer.Tick, AddressOf AutosaveTimer_Tick
        AddHandler _autosaveTimer.Tick, AddressOf AutosaveTimer_Tick
        _autosaveTimer.Start()

        Dim dragCreateToggle As CheckBox = TryCast(FindName("DragCreateToggle"), CheckBox)
        If dragCreateToggle IsNot Nothing Then
            RemoveHandler dragCreateToggle.Checked, AddressOf DragCreateToggle_Checked
            RemoveHandler dragCreateToggle.Unchecked, AddressOf DragCreateToggle_Unchecked
            AddHandler dragCreateToggle.Checked, AddressOf DragCreateToggle_Checked
            AddHandler dragCreateToggle.Unchecked, AddressOf DragCreateToggle_Unchecked
        End If

        RemoveHandler KeyDown, AddressOf OnMainWindowKeyDown
        AddHandler KeyDown, AddressOf OnMainWindowKeyDown
    End Sub

    Private Sub OnMainWindowKeyDown(sender As Object, e As KeyEventArgs)
        ' Don't interfere if a text editor or numeric field has focus
        If e.Handled OrElse ViewportKeyboardBinding.IsValueEditor(TryCast(Keyboard.FocusedElement, DependencyObject)) Then Return

        Dim vm = TryCast(DataContext, MainViewModelMinimal)

        Dim cmd As ICommand = Nothing
        If vm IsNot Nothing Then
            ' The modifier tests are exact comparisons, so Ctrl+Shift+S skips the Ctrl-only
            ' branch. Ctrl+Y and Ctrl+Shift+Z both run Redo, and Delete works only with no
            ' modifiers.
            If Keyboard.Modifiers = ModifierKeys.Control Then
                Select Case e.Key
                    Case Key.N : cmd = vm.NewSceneCommand
                    Case Key.O : cmd = vm.OpenFileCommand
                    Case Key.S : cmd = vm.SaveFileCommand
                    Case Key.Z : cmd = vm.UndoCommand
                    Case Key.Y : cmd = vm.RedoCommand
                    Case Key.C : cmd = vm.CopyCommand
                    Case Key.V : cmd = vm.PasteCommand
                End Select
            ElseIf Keyboard.Modifiers = (ModifierKeys.Control Or ModifierKeys.Shift) Then
                If e.Key = Key.S Then cmd = vm.SaveAsFileCommand
                If e.Key = Key.Z Then cmd = vm.RedoCommand
            ElseIf Keyboard.Modifiers = ModifierKeys.None AndAlso e.Key = Key.Delete Then
                cmd = vm.DeleteSelectedCommand
            End If
        End If

        If cmd IsNot Nothing Then
            If cmd.CanExecute(Nothing) Then cmd.Execute(Nothing)
            ' Once a command is mapped, the key counts as handled even when CanExecute is False,
            ' so it never reaches other handlers.
            e.Handled = True
        Else
            ' Handle Viewport Overlay Toggle (F1) & Grid Toggle (F2)
            Select Case e.Key
                Case Key.F1 ' F1 key for overlay toggle
                    If _viewport IsNot Nothing Then
                        _viewport.ToggleTestOverlay()
                    End If
                    e.Handled = True
                Case Key.F2 ' F2 key for Grid toggle
                    If _viewport IsNot Nothing Then
                        ' A Static local persists across calls for this window and starts True, so
                        ' the first F2 turns the grid off: True becomes False.
                        Static gridEnabled As Boolean = True
                        gridEnabled = Not gridEnabled
                        _viewport.SetGridEnabled(gridEnabled)

                        Dim mainVm = TryCast(DataContext, MainViewModelMinimal)
                        If mainVm IsNot Nothing Then
                            mainVm.StatusText = $"3D Grid: {(If(gridEnabled, "Enabled", "Disabled"))}"
                        End If
                    End If
                    e.Handled = True
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Bad step text falls back to 256. Epsilon is parsed with the invariant culture first, then
    ''' the current culture, then falls back to 0.002. Example: "0,001" fails the invariant parse
    ''' because Float does not allow thousands separators, and a culture with a comma decimal
    ''' separator then reads it as 0.001. Neither value is range-checked here.
    ''' </summary>
    Private Sub ApplyQuality_Click(sender As Object, e As RoutedEventArgs)
        Dim vm = TryCast(DataContext, MainViewModelMinimal)
        Try
            Dim maxStepsBox = TryCast(FindName("MaxStepsBox"), TextBox)
            Dim epsilonBox = TryCast(FindName("EpsilonBox"), TextBox)

            If maxStepsBox Is Nothing OrElse epsilonBox Is Nothing OrElse _viewport Is Nothing Then Return

            Dim steps As Integer
            If Not Integer.TryParse(maxStepsBox.Text, steps) Then steps = 256

            Dim eps As Single
            If Not Single.TryParse(epsilonBox.Text, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, eps) Then
                If Not Single.TryParse(epsilonBox.Text, eps) Then eps = 0.002F
            End If

            _viewport.SetRaymarchQuality(steps, eps)

            If vm IsNot Nothing Then vm.StatusText = $"Quality: steps={steps}, eps={eps}"
        Catch ex As Exception
            If vm IsNot Nothing Then vm.StatusText = "Applying quality failed: " & ex.Message
        End Try
    End Sub

    Private Sub ResetCameraOverrides_Click(sender As Object, e As RoutedEventArgs)
        If _viewport IsNot Nothing Then
            _viewport.ResetCamera(True)
        End If

        Dim vm = TryCast(DataContext, MainViewModelMinimal)
        If vm IsNot Nothing Then
            vm.StatusText = "Camera reset to default position"
        End If
    End Sub

    ' --- Gizmo Mode Toggles ---

    Private Sub GizmoMove_Click(sender As Object, e As RoutedEventArgs)
        ' Mode changes and their status messages happen only when a viewport exists.
        If _viewport IsNot Nothing Then
            _viewport.SetGizmoMode(BradeZo.Core.Viewport.Gizmos.TransformGizmo.GizmoMode.Translate)
            Dim vm = TryCast(DataContext, MainViewModelMinimal)
            If vm IsNot Nothing Then vm.StatusText = "Gizmo Mode: Translate"
        End If
    End Sub

    Private Sub GizmoRotate_Click(sender As Object, e As RoutedEventArgs)
        If _viewport IsNot Nothing Then
            _viewport.SetGizmoMode(BradeZo.Core.Viewport.Gizmos.TransformGizmo.GizmoMode.Rotate)
            Dim vm = TryCast(DataContext, MainViewModelMinimal)
            If vm IsNot Nothing Then vm.StatusText = "Gizmo Mode: Rotate"
        End If
    End Sub

    Private Sub GizmoScale_Click(sender As Object, e As RoutedEventArgs)
        If _viewport IsNot Nothing Then
            _viewport.SetGizmoMode(BradeZo.Core.Viewport.Gizmos.TransformGizmo.GizmoMode.Scale)
            Dim vm = TryCast(DataContext, MainViewModelMinimal)
            If vm IsNot Nothing Then vm.StatusText = "Gizmo Mode: Scale"
        End If
    End Sub

    ' --- Preset Handling ---

    Private Sub ApplySpherePreset_Click(sender As Object, e As RoutedEventArgs)
        Dim vm = TryCast(DataContext, MainViewModelMinimal)
        If vm IsNot Nothing Then vm.StatusText = "Sphere preset applied"
    End Sub

    Private Sub SaveSpherePreset_Click(sender As Object, e As RoutedEventArgs)
        Dim vm = TryCast(DataContext, MainViewModelMinimal)
        If vm IsNot Nothing Then vm.StatusText = "Sphere preset saved"
    End Sub

    Private Sub ApplyBoxPreset_Click(sender As Object, e As RoutedEventArgs)
        Dim vm = TryCast(DataContext, MainViewModelMinimal)
        If vm IsNot Nothing Then vm.StatusText = "Box preset applied"
    End Sub

    Private Sub SaveBoxPreset_Click(sender As Object, e As RoutedEventArgs)
        Dim vm = TryCast(DataContext, MainViewModelMinimal)
        If vm IsNot Nothing Then vm.StatusText = "Box preset saved"
    End Sub

    Private Sub ApplyCylinderPreset_Click(sender As Object, e As RoutedEventArgs)
        Dim vm = TryCast(DataContext, MainViewModelMinimal)
        If vm IsNot Nothing Then vm.StatusText = "Cylinder preset applied"
    End Sub

    Private Sub SaveCylinderPreset_Click(sender As Object, e As RoutedEventArgs)
        Dim vm = TryCast(DataContext, MainViewModelMinimal)
        If vm IsNot Nothing Then vm.StatusText = "Cylinder preset saved"
    End Sub

    Private Sub RenameSpherePreset_Click(sender As Object, e As RoutedEventArgs)
        Dim vm = TryCast(DataContext, MainViewModelMinimal)
        If vm IsNot Nothing Then vm.StatusText = "Sphere preset renamed"
    End Sub

    Private Sub DeleteSpherePreset_Click(sender As Object, e As RoutedEventArgs)
        Dim vm = TryCast(DataContext, MainViewModelMinimal)
        If vm IsNot Nothing Then vm.StatusText = "Sphere preset deleted"
    End Sub

    Private Sub RenameBoxPreset_Click(sender As Object, e As RoutedEventArgs)
        Dim vm = TryCast(DataContext, MainViewModelMinimal)
        If vm IsNot Nothing Then vm.StatusText = "Box preset renamed"
    End Sub

    Private Sub DeleteBoxPreset_Click(sender As Object, e As RoutedEventArgs)
        Dim vm = TryCast(DataContext, MainViewModelMinimal)
        If vm IsNot Nothing Then vm.StatusText = "Box preset deleted"
    End Sub

    Private Sub RenameCylinderPreset_Click(sender As Object, e As RoutedEventArgs)
        Dim vm = TryCast(DataContext, MainViewModelMinimal)
        If vm IsNot Nothing Then vm.StatusText = "Cylinder preset renamed"
    End Sub

    Private Sub DeleteCylinderPreset_Click(sender As Object, e As RoutedEventArgs)
        Dim vm = TryCast(DataContext, MainViewModelMinimal)
        If vm IsNot Nothing Then vm.StatusText = "Cylinder preset deleted"
    End Sub

    ' Force an immediate scene rebuild/upload without changing selection
    Public Sub RequestImmediateSceneRebuild()
        If _closed Then Return
        _pendingSceneUpdate = False
        _updateTimer.Stop()
        StartAsyncSceneBuild()
    End Sub

    ' Focus camera on the currently selected node in the scene
    Public Sub FocusOnSelected()
        Dim vm = TryCast(DataContext, MainViewModelMinimal)

        If vm IsNot Nothing AndAlso vm.Scene IsNot Nothing AndAlso vm.Scene.SelectedNode IsNot Nothing AndAlso _viewport IsNot Nothing Then
            Dim node = vm.Scene.SelectedNode
            ' Transform the node's pivot into world space to get the correct target
            Dim target As Vector3 = Vector3.Transform(node.Transform.Pivot, vm.Scene.GetWorldMatrix(node))

            _viewport.SetCameraTarget(target, True)
            vm.StatusText = $"Focused camera on {node.Name}"
        End If
    End Sub

    ' Zoom camera to fit entire scene
    Public Sub ZoomToFitAll()
        Dim vm = TryCast(DataContext, MainViewModelMinimal)

        If vm IsNot Nothing AndAlso vm.Scene IsNot Nothing AndAlso _viewport IsNot Nothing Then
            Dim bounds = CalculateSceneBounds(vm.Scene)
            If bounds IsNot Nothing Then
                _viewport.ZoomToFit(bounds.Value, True)
                vm.StatusText = "Camera zoomed to fit scene"
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds the combined SDF and reads its bounds. Infinite or NaN bounds return Nothing, and
    ''' each size axis is clamped to at least 1, for example a flat (4,0,4) becomes (4,1,4).
    ''' Exceptions go to the status text and return Nothing.
    ''' </summary>
    Private Function CalculateSceneBounds(scene As SceneViewModel) As Vector3?
        Try
            Dim sdf = scene.BuildCombinedSdf()

            Dim b = sdf.GetBounds()

            ' Don't use bounds with infinite/NaN size
            If Not b.IsFinite Then Return Nothing

            _viewport.SetCameraTarget(b.Center, False)
            Return Vector3.Max(b.Size, Vector3.One) ' Ensure minimum size
        Catch ex As Exception
            Dim vm = TryCast(DataContext, MainViewModelMinimal)
            If vm IsNot Nothing Then vm.StatusText = $"Cannot frame scene: {ex.Message}"
            Return Nothing
        End Try
    End Function

    Private Sub OnNodeTransformChanged(sender As Object, e As SceneNode)
        If e Is Nothing Then Return

        ' Keep the property panel bound to the same node
        If _propertyGrid IsNot Nothing AndAlso _propertyGrid.Target Is e Then
            _propertyGrid.Target = e
        End If

        ' Unlike structure changes, the timer is not restarted while it is running, so a
        ' continuous gizmo drag rebuilds about every 33 ms instead of waiting until the drag
        ' stops.
        _pendingSceneUpdate = True
        If Not _updateTimer.IsEnabled Then _updateTimer.Start()

        Dim vm = TryCast(DataContext, MainViewModelMinimal)
        If vm IsNot Nothing Then vm.StatusText = $"Moved {e.Name} to {e.Transform.Position}"
    End Sub
    ''' <summary>
    ''' The keyboard operation is cancelled and the grid's pending edit committed before the gizmo
    ''' edit opens, so neither is mixed into it. If BeginEdit returns False the id stays empty and
    ''' completion does nothing.
    ''' </summary>
    Private Sub OnTransformEditStarted()
        _keyboardBinding?.Cancel()
        _propertyGrid?.CommitPendingEdit()
        Dim vm = TryCast(DataContext, MainViewModelMinimal)
        _transformEditId = Guid.Empty
        _transformEditScene = vm?.Scene
        If _transformEditScene IsNot Nothing AndAlso _transformEditScene.BeginEdit() Then _transformEditId = _transformEditScene.CurrentEditId
    End Sub

    Private Sub AutosaveTimer_Tick(sender As Object, e As EventArgs)
        TryCast(DataContext, MainViewModelMinimal)?.CaptureAutosave()
    End Sub

    Private Sub OnTransformDiagnostic(message As String)
        Dim vm = TryCast(DataContext, MainViewModelMinimal)
        If vm IsNot Nothing Then vm.StatusText = message
    End Sub

    ''' <summary>
    ''' Commits or cancels on the scene where the edit began. Clearing both fields afterwards makes
    ''' a second completion event a no-op.
    ''' </summary>
    Private Sub OnTransformEditCompleted(canceled As Boolean)
        Dim scene = _transformEditScene
        If scene Is Nothing OrElse _transformEditId = Guid.Empty Then Return
        If canceled Then scene.CancelEdit(_transformEditId) Else scene.CommitEdit(_transformEditId)
        _transformEditId = Guid.Empty
        _transformEditScene = Nothing
    End Sub

    ''' <summary>
    ''' Resolves the index through the viewport's own mapping; an unknown index is only reported in
    ''' the status text. The view model's Scene is expected to be present.
    ''' </summary>
    Private Sub OnViewportPrimitivePicked(primitiveIndex As Integer)
        Dim vm = TryCast(DataContext, MainViewModelMinimal)

        If vm Is Nothing OrElse _viewport Is Nothing Then
            Return
        End If

        Dim selectedNode As SceneNode = _viewport.GetNodeForPrimitiveIndex(primitiveIndex)
        If selectedNode IsNot Nothing Then
            vm.Scene.SelectedNode = selectedNode
            vm.StatusText = $"Selected: {selectedNode.Name}"
        Else
            vm.StatusText = $"Picked primitive index: {primitiveIndex}"
        End If
    End Sub

    ''' <summary>
    ''' _closed is set first so handlers fired during teardown bail out, and the version bump drops
    ''' any build still running. AttachViewModel(Nothing) unhooks the scene and clears the selection
    ''' before the grid is disposed, and because _closed is set it schedules nothing. The view model
    ''' accepts the close and is disposed before the timers and build token are released.
    ''' </summary>
    Protected Overrides Sub OnClosed(e As EventArgs)
        _closed = True
        _buildVersion += 1
        _viewport?.CancelTransformEdit()
        _keyboardBinding?.Dispose()
        _keyboardBinding = Nothing
        AttachViewModel(Nothing)
        RemoveHandler DataContextChanged, AddressOf OnEditorDataContextChanged
        RemoveHandler KeyDown, AddressOf OnMainWindowKeyDown
        Dim dragCreateToggle As CheckBox = TryCast(FindName("DragCreateToggle"), CheckBox)
        If dragCreateToggle IsNot Nothing Then
            RemoveHandler dragCreateToggle.Checked, AddressOf DragCreateToggle_Checked
            RemoveHandler dragCreateToggle.Unchecked, AddressOf DragCreateToggle_Unchecked
        End If
        _propertyGrid?.Dispose()
        If _viewport IsNot Nothing Then
            RemoveHandler _viewport.ViewportPickHit, AddressOf OnViewportPickHit
            RemoveHandler _viewport.ViewportPrimitivePicked, AddressOf OnViewportPrimitivePicked
            RemoveHandler _viewport.NodeTransformChanged, AddressOf OnNodeTransformChanged
            RemoveHandler _viewport.TransformEditStarted, AddressOf OnTransformEditStarted
            RemoveHandler _viewport.TransformEditCompleted, AddressOf OnTransformEditCompleted
            RemoveHandler _viewport.TransformDiagnostic, AddressOf OnTransformDiagnostic
        End If
        _autosaveTimer.Stop()
        RemoveHandler _autosaveTimer.Tick, AddressOf AutosaveTimer_Tick
        Dim viewModel = TryCast(DataContext, MainViewModelMinimal)
        viewModel?.AcceptClose()
        viewModel?.Dispose()
        _updateTimer.Stop()
        RemoveHandler _updateTimer.Tick, AddressOf UpdateTimer_Tick
        _buildCts?.Cancel()
        _buildCts?.Dispose()
        _buildCts = Nothing
        MyBase.OnClosed(e)
    End Sub

    ''' <summary>
    ''' Losing focus ends gizmo, keyboard and grid interactions so none is left half-finished while
    ''' another window is active.
    ''' </summary>
    Protected Overrides Sub OnDeactivated(e As EventArgs)
        MyBase.OnDeactivated(e)
        If Not _closed Then EndActiveInteractions()
    End Sub

    ''' <summary>
    ''' Cancels interactions on every component that might hold one; each call is skipped when that
    ''' component does not exist.
    ''' </summary>
    Private Sub EndActiveInteractions()
        _uiPrototype?.CancelInteraction()
        _keyboardBinding?.Cancel()
        _viewport?.CancelTransformEdit()
        _propertyGrid?.EndInteraction()
    End Sub

    ''' <summary>
    ''' A second click only activates the existing window. Interactions are ended first, and Owner
    ''' keeps the preview above this window.
    ''' </summary>
    Private Sub OpenUiPreview_Click(sender As Object, e As RoutedEventArgs)
        If _uiPrototype IsNot Nothing Then
            _uiPrototype.Activate()
            Return
        End If
        Dim vm = TryCast(DataContext, MainViewModelMinimal)
        If vm Is Nothing Then Return
        EndActiveInteractions()
        _uiPrototype = New Views.Editor.UiPrototypeWindow(vm, Nothing, False) With {.Owner = Me}
        AddHandler _uiPrototype.Closed, Sub()
                                            _uiPrototype = Nothing
                                        End Sub
        _uiPrototype.Show()
    End Sub

    ''' <summary>
    ''' Depth-first search in pre-order that returns the first node whose NodeId matches, or Nothing
    ''' for a Nothing list or no match.
    ''' </summary>
    Private Function FindNodeById(nodes As IEnumerable(Of SceneNode), id As Guid) As SceneNode
        If nodes Is Nothing Then Return Nothing

        For Each node In nodes
            If node.NodeId = id Then
                Return node
            End If

            Dim r = FindNodeById(node.Children, id)
            If r IsNot Nothing Then
                Return r
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Async Sub started from the UI thread. The previous build is cancelled, a new token is
    ''' created, and then the old source is disposed. After the await the code is back on the UI
    ''' thread, and the result is applied only if the token is intact and the version unchanged.
    ''' Example: build 5 is running when a change starts build 6; build 5 finishes, sees 5 differ
    ''' from 6 and returns.
    ''' </summary>
    Private Async Sub StartAsyncSceneBuild()
        If _closed Then Return
        Dim vm = TryCast(DataContext, MainViewModelMinimal)
        If vm Is Nothing OrElse _viewport Is Nothing Then Return
        Dim previousCts = _buildCts
        previousCts?.Cancel()
        _buildCts = New CancellationTokenSource()
        previousCts?.Dispose()
        Dim token = _buildCts.Token
        Dim currentVersion = Interlocked.Increment(_buildVersion)
        Try
            ' The snapshot is taken on the UI thread before the work moves to the thread pool.
            Dim nodes = vm.Scene.GetSnapshot()
            Dim compiled = Await Task.Run(Function() SceneCompiler.Compile(nodes, token), token)

            If token.IsCancellationRequested OrElse currentVersion <> _buildVersion Then Return
            ' Rendering and id mapping are uploaded before _compiledScene is replaced, so pick
            ' handlers see a compile that matches what the viewport shows.
            _viewport.RenderRaymarchPreview(compiled)
            _viewport.SetGpuIndexMappingIds(compiled.PrimitiveNodeIds)
            _compiledScene = compiled
            ' The resolvers capture this view model and look up nodes in its scene at call time.
            _viewport.SetNodeIdResolver(Function(id) FindNodeById(vm.Scene.RootNodes, id))
            _viewport.SetParentWorldResolver(Function(node) vm.Scene.GetParentWorldMatrix(node))
            vm.StatusText = $"Preview updated: {compiled.PrimitiveNodeIds.Count} primitives"
        Catch ex As OperationCanceledException
        Catch ex As Exception
            ' Errors from a build that has since been superseded are discarded silently; current
            ' ones are shown in the status text and logged with the build version.
            If token.IsCancellationRequested OrElse currentVersion <> _buildVersion Then Return
            vm.StatusText = "Preview is stale: scene compilation failed. " & ex.Message
            TryCast(Application.Current, Application)?.ServiceProvider?.GetService(Of ILogger(Of MainWindow))()?.
                LogError(ex, "Scene compilation or upload failed for revision {Revision}", currentVersion)
        End Try
    End Sub
End Class
