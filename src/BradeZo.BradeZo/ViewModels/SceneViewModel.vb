Imports System.Collections.ObjectModel
Imports BradeZo.BradeZo.Core.SDF
Imports BradeZo.BradeZo.Core.Scene.SceneGraph
Imports System.ComponentModel
Imports System.Numerics
Imports System.Threading
Imports System.Runtime.CompilerServices

Namespace ViewModels
Public Class SceneViewModel
    Implements INotifyPropertyChanged

    Private _rootNodes As ObservableCollection(Of SceneNode)
    Private _selectedNode As SceneNode
    Private _sphereCount As Integer
    Private _boxCount As Integer
    Private _cylinderCount As Integer
    Private _torusCount As Integer
    Private _capsuleCount As Integer
    Private _coneCount As Integer
    Private _roundedBoxCount As Integer
    Private _ellipsoidCount As Integer
    Private _octahedronCount As Integer
    Private _roundConeCount As Integer
    Private _cappedConeCount As Integer
    Private _clipboard As SceneNode
    ' History and dirty state for undo/redo. An edit is staged and
    ' committed as one history entry.
    Private _isDirty As Boolean
    Private ReadOnly _undoStack As New Stack(Of HistoryEntry)()
    Private ReadOnly _redoStack As New Stack(Of HistoryEntry)()
    Private _currentRevision As Guid = Guid.NewGuid()
    Private _savedRevision As Guid = _currentRevision
    Private _pendingEdit As HistoryEntry
    Private _CurrentEditId As Guid
    Private _commandEditDepth As Integer
    Private _restoring As Boolean
    Private ReadOnly _observedNodes As New HashSet(Of SceneNode)()
    Private ReadOnly _observedCollections As New HashSet(Of ObservableCollection(Of SceneNode))()

    Private Class HistoryEntry
        Public Property Snapshot As SceneHistorySnapshot
        Public Property Revision As Guid
        Public Property SelectionId As Guid?
    End Class

    Public ReadOnly Property CurrentRevision As Guid
        Get
            Return _currentRevision
        End Get
    End Property

    Public ReadOnly Property SavedRevision As Guid
        Get
            Return _savedRevision
        End Get
    End Property

    Public ReadOnly Property CurrentEditId As Guid
        Get
            Return _CurrentEditId
        End Get
    End Property

    ''' <summary>
    ''' Counts the undo and redo stacks together.
    ''' </summary>
    Private Const MaximumHistoryEntries As Integer = 100
    ''' <summary>
    ''' 64 MiB (64 × 1024 × 1024 bytes) shared by the undo and redo stacks. The pending edit is not
    ''' included.
    ''' </summary>
    Public Const DefaultHistoryByteBudget As Long = 67108864L
    Private _HistoryByteBudget As Long

    Public ReadOnly Property HistoryByteBudget As Long
        Get
            Return _HistoryByteBudget
        End Get
    End Property

    Public ReadOnly Property HistoryRetainedBytes As Long
        Get
            ' Summed on each read, so the cost grows with the number of entries.
            Return _undoStack.Sum(Function(entry) entry.Snapshot.RetainedBytes) +
                _redoStack.Sum(Function(entry) entry.Snapshot.RetainedBytes)
        End Get
    End Property

    Public ReadOnly Property PendingEditBytes As Long
        Get
            Return If(_pendingEdit Is Nothing, 0L, _pendingEdit.Snapshot.RetainedBytes)
        End Get
    End Property

    ' Raised so the UI can refresh the TreeView when nodes are added.
    Public Event SceneStructureChanged As EventHandler
    Public Sub New()
        Me.New(DefaultHistoryByteBudget)
    End Sub

    Public Sub New(historyByteBudget As Long)
        ' Zero is allowed. With a zero budget, every entry that retains any bytes is trimmed at
        ' once, so nothing can be undone.
        If historyByteBudget < 0 Then
            Throw New ArgumentOutOfRangeException(NameOf(historyByteBudget))
        End If
        _HistoryByteBudget = historyByteBudget
        _rootNodes = New ObservableCollection(Of SceneNode)()
        ' Reset runs during construction, after the budget is set, so the first history trim
        ' already sees the budget.
        Reset()
    End Sub
    Public Property RootNodes As ObservableCollection(Of SceneNode)
        Get
            Return _rootNodes
        End Get
        Set(value As ObservableCollection(Of SceneNode))
            ' Replacing the collection is not recorded in history. It moves the handlers to the
            ' new collection so the old one can no longer mark the scene dirty.
            If Not ReferenceEquals(_rootNodes, value) Then
                _rootNodes = value
                RefreshSubscriptions()
                OnPropertyChanged(NameOf(RootNodes))
                RaiseEvent SceneStructureChanged(Me, EventArgs.Empty)
                IsDirty = True
            End If
        End Set
    End Property

    Public Property SelectedNode As SceneNode
        Get
            Return _selectedNode
        End Get
        Set(value As SceneNode)
            If Not ReferenceEquals(_selectedNode, value) Then
                ' Outside a command, changing the selection ends the current continuous edit.
                ' Inside a command, the selection change belongs to that command's step.
                If _commandEditDepth = 0 Then CommitEdit()
                _selectedNode = value
                OnPropertyChanged(NameOf(SelectedNode))
            End If
        End Set
    End Property

    Public Property IsDirty As Boolean
        Get
            Return _isDirty
        End Get
        Private Set(value As Boolean)
            ' Dirty state compares revisions rather than tracking a flag. Each mark issues a fresh
            ' revision, and marking clean records the current revision as saved.
            If value Then
                _currentRevision = Guid.NewGuid()
            Else
                _savedRevision = _currentRevision
            End If
            UpdateDirtyState()
        End Set
    End Property

    Private Sub UpdateDirtyState()
        OnPropertyChanged(NameOf(CurrentRevision))
        OnPropertyChanged(NameOf(SavedRevision))

        ' Undo and cancel assign stored revisions directly, so the scene can become clean again
        ' without a save.
        Dim dirty = _currentRevision <> _savedRevision
        If _isDirty <> dirty Then
            _isDirty = dirty
            OnPropertyChanged(NameOf(IsDirty))
        End If
    End Sub

    Public ReadOnly Property IsEditing As Boolean
        Get
            Return _pendingEdit IsNot Nothing
        End Get
    End Property

    Public ReadOnly Property CanUndo As Boolean
        Get
            ' A pending edit counts as undoable because TryUndo commits it first and then reverts
            ' it.
            Return _undoStack.Count > 0 OrElse IsEditing
        End Get
    End Property

    Public ReadOnly Property CanRedo As Boolean
        Get
            ' Redo is unavailable during an edit, since committing a real change clears the redo
            ' stack.
            Return _redoStack.Count > 0 AndAlso Not IsEditing
        End Get
    End Property

    Public ReadOnly Property CanPaste As Boolean
        Get
            Return _clipboard IsNot Nothing
        End Get
    End Property
    Private _useSdfKitPrimitives As Boolean = True
    ''' <summary>
    ''' This setting is not recorded in history and does not mark the scene dirty.
    ''' </summary>
    Public Property UseSdfKitPrimitives As Boolean
        Get
            Return _useSdfKitPrimitives
        End Get
        Set(value As Boolean)
            If _useSdfKitPrimitives = value Then Return
            _useSdfKitPrimitives = value
            OnPropertyChanged(NameOf(UseSdfKitPrimitives))
        End Set
    End Property
    Public Sub Reset()
        ' The pending edit is committed before history is cleared. Clearing the roots fires the
        ' collection handler and marks the scene dirty, which the IsDirty = False below then
        ' records as saved.
        CommitEdit()
        RootNodes.Clear()
        ' Create a root node to hold top-level objects.
        RootNodes.Add(New SceneNode("Scene Root"))
        ' Clear selection and reset counters.
        SelectedNode = Nothing
        _sphereCount = 0
        _boxCount = 0
        _cylinderCount = 0
        _torusCount = 0
        _capsuleCount = 0
        _coneCount = 0
        _roundedBoxCount = 0
        _ellipsoidCount = 0
        _octahedronCount = 0
        _roundConeCount = 0
        _cappedConeCount = 0
        _clipboard = Nothing
        ' Clear history stacks.
        _undoStack.Clear()
        _redoStack.Clear()
        NotifyHistoryMemory()
        RefreshSubscriptions()

        ' Reset dirty flag and notify the UI of command state changes.
        IsDirty = False
        OnPropertyChanged(NameOf(CanUndo))
        OnPropertyChanged(NameOf(CanRedo))
        OnPropertyChanged(NameOf(CanPaste))

        RaiseEvent SceneStructureChanged(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Replaces the entire scene graph with a sequence of root nodes. This is primarily
    ''' intended for loading a scene from disk. It simply updates the view model’s root
    ''' nodes and clears history and clipboard.
    ''' </summary>
    ''' <param name="nodes">The root nodes of the loaded scene graph.</param>
    Public Sub ReplaceScene(nodes As IEnumerable(Of SceneNode))
        ' Loading is not undoable. History and clipboard are discarded rather than kept around for
        ' a different document.
        CommitEdit()
        RootNodes.Clear()
        ' Nothing is loaded from a null sequence or from null entries. A result with no roots gets
        ' a fresh "Scene Root", so GetDefaultParent always finds a root.
        If nodes IsNot Nothing Then
            For Each node In nodes
                If node IsNot Nothing Then
                    RootNodes.Add(node)
                End If
            Next
        End If
        If RootNodes.Count = 0 Then
            RootNodes.Add(New SceneNode("Scene Root"))
        End If
        SelectedNode = Nothing
        _clipboard = Nothing
        _undoStack.Clear()
        _redoStack.Clear()
        NotifyHistoryMemory()
        RefreshSubscriptions()
        IsDirty = False
        OnPropertyChanged(NameOf(CanUndo))
        OnPropertyChanged(NameOf(CanRedo))
        OnPropertyChanged(NameOf(CanPaste))
        RaiseEvent SceneStructureChanged(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Clears the dirty flag without modifying the scene. Useful after a successful file save.
    ''' </summary>
    Public Sub MarkClean()
        ' Committing first issues a revision for the pending changes, which is then recorded as
        ' saved.
        CommitEdit()
        IsDirty = False
    End Sub

    ''' <summary>
    ''' Marks the scene as dirty (needing save). Called by tools and external edits.
    ''' </summary>
    Public Sub MarkDirty()
        ' Issues a new revision even when nothing changed, so the scene reports dirty until the
        ' next save or an undo to a saved revision.
        IsDirty = True
    End Sub

    ''' <summary>
    ''' Adds a new sphere primitive to the scene. The sphere is inserted as a child of the
    ''' scene root
    ''' and pushes the current state onto the undo stack. It is assigned a unique name
    ''' (e.g. "Sphere
    ''' 1") and becomes the selected node. Geometry and deformation parameters default to
    ''' their
    ''' Dart defaults.
    ''' </summary>
    Public Function AddSphere() As SceneNode
        Return ExecuteEdit(Function() AddSphereCore())
    End Function

    Public Function AddExtendedPrimitive(kind As SceneNode.PrimitiveType, Optional customParameters As Single() = Nothing) As SceneNode
        Return ExecuteEdit(Function() AddPrimitive(GetDefaultParent(), kind, customParameters))
    End Function

    ''' <summary>Adds a primitive of the kind as the last child of <paramref name="parent"/> and selects it.</summary>
    Public Function AddPrimitive(parent As SceneNode, kind As SceneNode.PrimitiveType, Optional customParameters As Single() = Nothing) As SceneNode
        Return ExecuteEdit(Function()
                               ' Custom parameters are cloned so the caller's array cannot later
                               ' change the stored node. Catalog defaults are used when none are
                               ' given.
                               Dim parameters = If(customParameters Is Nothing, PrimitiveCatalog.Defaults(kind), DirectCast(customParameters.Clone(), Single()))
                               If parameters.Length = 0 Then Throw New ArgumentOutOfRangeException(NameOf(kind))
                               ' The catalog knows the kinds from RoundBox on. The built-in kinds
                               ' below it need every dimension positive, as SetPrimitiveParameter
                               ' checks them.
                               Dim validationError = If(kind >= SceneNode.PrimitiveType.RoundBox, PrimitiveCatalog.ValidationError(kind, parameters),
                                   If(parameters.All(Function(dimension) Single.IsFinite(dimension) AndAlso dimension > 0.0F AndAlso dimension <= 1000000.0F), Nothing, "Dimensions must be positive and at most one million scene units."))
                               If validationError IsNot Nothing Then Throw New ArgumentException(validationError)
                               Dim baseName = kind.ToString()
                               Dim index = 1
                               ' Picks the lowest free number among the parent's direct children
                               ' using an exact, case-sensitive match. For example, with
                               ' "Octahedron 1" and "Octahedron 3" present, the new node becomes
                               ' "Octahedron 2".
                               While parent.Children.Any(Function(child) child.Name = baseName & " " & index.ToString())
                                   index += 1
                               End While
                               Dim node = New SceneNode(baseName & " " & index.ToString()) With {.Primitive = kind, .PrimitiveParameters = parameters}
                               parent.Children.Add(node)
                               SelectedNode = node
                               RaiseEvent SceneStructureChanged(Me, EventArgs.Empty)
                               IsDirty = True
                               Return node
                           End Function)
    End Function

    ''' <summary>
    ''' Gives <paramref name="node"/> the primitive kind and parameters in place, keeping its name,
    ''' transform and material, and selects it.
    ''' </summary>
    Public Function ReplaceWithPrimitive(node As SceneNode, kind As SceneNode.PrimitiveType, parameters As Single()) As SceneNode
        Return ExecuteEdit(Function()
                               Dim values = DirectCast(parameters.Clone(), Single())
                               Dim validationError = PrimitiveCatalog.ValidationError(kind, values)
                               If validationError IsNot Nothing Then Throw New ArgumentException(validationError)
                               node.Primitive = kind
                               node.PrimitiveParameters = values
                               SelectedNode = node
                               Return node
                           End Function)
    End Function

    ''' <summary>
    ''' Keys the node's rotation, and its position when <paramref name="includePosition"/> is set,
    ''' and its scale unless it is a bone (a bone carries its scale as length), at the time. A key
    ''' already at that time keeps its easing.
    ''' </summary>
    Public Sub SetKey(node As SceneNode, time As Single, position As Vector3, rotation As Vector3, scale As Vector3, includePosition As Boolean)
        ExecuteEdit(Function()
                        Dim animation = node.Animation
                        If includePosition Then animation = Keyed(animation, AnimationChannel.Position, time, position)
                        animation = Keyed(animation, AnimationChannel.Rotation, time, rotation)
                        If node.Kind <> SceneNode.SceneNodeKind.Bone Then animation = Keyed(animation, AnimationChannel.Scale, time, scale)
                        node.Animation = animation
                        ReviseAnimation()
                        Return True
                    End Function)
    End Sub

    ''' <summary>Removes the node's keys at the time from every channel.</summary>
    Public Sub DeleteKey(node As SceneNode, time As Single)
        ExecuteEdit(Function()
                        node.Animation = node.Animation.WithoutKey(time)
                        Return True
                    End Function)
    End Sub

    ''' <summary>Removes every key of the node.</summary>
    Public Sub ClearKeys(node As SceneNode)
        ExecuteEdit(Function()
                        node.Animation = NodeAnimation.Empty
                        Return True
                    End Function)
    End Sub

    ''' <summary>
    ''' Checks every node's keys after an animation edit. Run inside an edit, so keys beyond
    ''' NodeAnimation's limits throw and the whole edit is rolled back.
    ''' </summary>
    Public Sub ReviseAnimation()
        Dim pending As New Stack(Of SceneNode)(RootNodes)
        While pending.Count > 0
            Dim node = pending.Pop()
            Dim problem = node.Animation.ValidationError()
            If problem IsNot Nothing Then Throw New InvalidOperationException($"'{node.Name}': {problem}")
            For Each child In node.Children
                pending.Push(child)
            Next
        End While
    End Sub

    ''' <summary>
    ''' Calls the public overload, which runs inline inside the surrounding ExecuteEdit, so the
    ''' sphere is still one step.
    ''' </summary>
    Private Function AddSphereCore() As SceneNode
        Return AddSphere(2.0)
    End Function

    Public Function AddSphere(radius As Double, Optional name As String = Nothing) As SceneNode
        Return ExecuteEdit(Function() AddSphereCore(radius, name))
    End Function

    Private Function AddSphereCore(radius As Double, Optional name As String = Nothing) As SceneNode
        ' Fall back to a small positive radius when invalid.
        If radius <= 0 Then radius = 0.001
        ' The counter advances even when a name is given. Counters are not part of history, so
        ' undo or a failed edit leaves the numbering where it is.
        Dim nodeName = If(name, "Sphere " & (_sphereCount + 1).ToString())
        Dim newNode As New SceneNode(nodeName)
        ' Mark as a primitive and set its numeric parameters.
        newNode.Primitive = SceneNode.PrimitiveType.Sphere
        newNode.PrimitiveParameters = {CSng(radius)}
        newNode.Transform.Scale = New System.Numerics.Vector3(1, 1, 1)
        ' Insert into the default parent and select the new node.
        GetDefaultParent().Children.Add(newNode)
        SelectedNode = newNode
        ' Increment counter and notify the UI.
        _sphereCount += 1
        RaiseEvent SceneStructureChanged(Me, EventArgs.Empty)
        ' Mark the scene as dirty.
        IsDirty = True
        Return newNode
    End Function

    ''' <summary>
    ''' Adds a new box primitive to the scene. The box is inserted as a child of the
    ''' default parent,
    ''' assigned a unique name (e.g. "Box 1"), pushed onto the undo stack, selected and
    ''' reflected in
    ''' the dirty state. Parameter values fall back to the Dart defaults.
    ''' </summary>
    Public Function AddBox() As SceneNode
        Return ExecuteEdit(Function() AddBoxCore())
    End Function

    Private Function AddBoxCore() As SceneNode
        Return AddBox(2.0, 2.0, 2.0)
    End Function

    Public Function AddBox(sizeX As Double, sizeY As Double, sizeZ As Double, Optional name As String = Nothing) As SceneNode
        Return ExecuteEdit(Function() AddBoxCore(sizeX, sizeY, sizeZ, name))
    End Function

    Private Function AddBoxCore(sizeX As Double, sizeY As Double, sizeZ As Double, Optional name As String = Nothing) As SceneNode
        ' Fall back to a small positive size when values are invalid.
        If sizeX <= 0 Then sizeX = 0.001
        If sizeY <= 0 Then sizeY = 0.001
        If sizeZ <= 0 Then sizeZ = 0.001
        ' Create a node for the box and set its parameters.
        Dim nodeName = If(name, "Box " & (_boxCount + 1).ToString())
        Dim newNode As New SceneNode(nodeName)
        newNode.Primitive = SceneNode.PrimitiveType.Box
        newNode.PrimitiveParameters = {CSng(sizeX), CSng(sizeY), CSng(sizeZ)}
        newNode.Transform.Scale = New System.Numerics.Vector3(1, 1, 1)
        ' Insert the node, select it and increment the counter.
        GetDefaultParent().Children.Add(newNode)
        SelectedNode = newNode
        _boxCount += 1
        ' Notify the UI and mark dirty.
        RaiseEvent SceneStructureChanged(Me, EventArgs.Empty)
        IsDirty = True
        Return newNode
    End Function

    ''' <summary>
    ''' Adds a new cylinder primitive to the scene. The cylinder’s default radius and height
    ''' mirror
    ''' the Dart defaults. A unique name (e.g. "Cylinder 1") is assigned and the node is
    ''' inserted
    ''' into the default parent, selected and marked dirty.
    ''' </summary>
    Public Function AddCylinder() As SceneNode
        Return ExecuteEdit(Function() AddCylinderCore())
    End Function

    Private Function AddCylinderCore() As SceneNode
        Return AddCylinder(1.0, 2.0)
    End Function

    Public Function AddCylinder(radius As Double, height As Double, Optional name As String = Nothing) As SceneNode
        Return ExecuteEdit(Function() AddCylinderCore(radius, height, name))
    End Function

    Private Function AddCylinderCore(radius As Double, height As Double, Optional name As String = Nothing) As SceneNode
        ' Fall back to a small positive value when invalid.
        If radius <= 0 Then radius = 0.001
        If height <= 0 Then height = 0.001
        Dim nodeName = If(name, "Cylinder " & (_cylinderCount + 1).ToString())
        Dim newNode As New SceneNode(nodeName)
        newNode.Primitive = SceneNode.PrimitiveType.Cylinder
        newNode.PrimitiveParameters = {CSng(radius), CSng(height)}
        newNode.Transform.Scale = New System.Numerics.Vector3(1, 1, 1)
        GetDefaultParent().Children.Add(newNode)
        SelectedNode = newNode
        _cylinderCount += 1
        RaiseEvent SceneStructureChanged(Me, EventArgs.Empty)
        IsDirty = True
        Return newNode
    End Function

    ''' <summary>
    ''' Adds a new torus primitive to the scene with default major and minor radii. The
    ''' torus is
    ''' assigned a unique name, inserted under the default parent, selected and marked
    ''' dirty.
    ''' </summary>
    Public Function AddTorus(Optional major As Double = 2.0, Optional minor As Double = 0.5) As SceneNode
        Return ExecuteEdit(Function() AddTorusCore(major, minor))
    End Function

    Private Function AddTorusCore(Optional major As Double = 2.0, Optional minor As Double = 0.5) As SceneNode
        ' Use provided values or defaults.
        _torusCount += 1
        Dim nodeName = "Torus " & _torusCount.ToString()
        Dim newNode As New SceneNode(nodeName)
        newNode.Primitive = SceneNode.PrimitiveType.Torus
        newNode.PrimitiveParameters = {CSng(major), CSng(minor)}
        newNode.Transform.Scale = New System.Numerics.Vector3(1, 1, 1)
        GetDefaultParent().Children.Add(newNode)
        SelectedNode = newNode
        RaiseEvent SceneStructureChanged(Me, EventArgs.Empty)
        IsDirty = True
        Return newNode
    End Function

    ''' <summary>
    ''' Adds a new capsule primitive to the scene. The capsule is assigned a unique name,
    ''' inserted
    ''' under the default parent, selected and marked dirty. The default radius and height
    ''' mirror
    ''' the Dart defaults.
    ''' </summary>
    Public Function AddCapsule(Optional radius As Double = 1.0, Optional height As Double = 2.0) As SceneNode
        Return ExecuteEdit(Function() AddCapsuleCore(radius, height))
    End Function

    Private Function AddCapsuleCore(Optional radius As Double = 1.0, Optional height As Double = 2.0) As SceneNode
        _capsuleCount += 1
        Dim nodeName = "Capsule " & _capsuleCount.ToString()
        Dim newNode As New SceneNode(nodeName)
        newNode.Primitive = SceneNode.PrimitiveType.Capsule
        newNode.PrimitiveParameters = {CSng(radius), CSng(height)}
        newNode.Transform.Scale = New System.Numerics.Vector3(1, 1, 1)
        GetDefaultParent().Children.Add(newNode)
        SelectedNode = newNode
        RaiseEvent SceneStructureChanged(Me, EventArgs.Empty)
        IsDirty = True
        Return newNode
    End Function

    ''' <summary>
    ''' Adds a cone primitive to the scene. It is assigned a unique name, inserted
    ''' under the
    ''' default parent, selected and marked as dirty.
    ''' </summary>
    Public Function AddCone(Optional height As Double = 2.0, Optional radius As Double = 1.0) As SceneNode
        Return ExecuteEdit(Function() AddConeCore(height, radius))
    End Function

    Private Function AddConeCore(Optional height As Double = 2.0, Optional radius As Double = 1.0) As SceneNode
        _coneCount += 1
        Dim nodeName = "Cone " & _coneCount.ToString()
        Dim newNode As New SceneNode(nodeName)
        newNode.Primitive = SceneNode.PrimitiveType.Cone
        ' Parameters are stored radius first, although the method takes height first.
        newNode.PrimitiveParameters = {CSng(radius), CSng(height)}
        newNode.Transform.Scale = New System.Numerics.Vector3(1, 1, 1)
        GetDefaultParent().Children.Add(newNode)
        SelectedNode = newNode
        RaiseEvent SceneStructureChanged(Me, EventArgs.Empty)
        IsDirty = True
        Return newNode
    End Function

    ''' <summary>
    ''' Adds a rounded box primitive to the scene. Default size and roundness mirror
    ''' the
    ''' Dart defaults. The primitive is assigned a unique name, inserted under the
    ''' default
    ''' parent, selected and marked dirty.
    ''' </summary>
    Public Function AddRoundedBox(Optional sx As Double = 1.0, Optional sy As Double = 1.0, Optional sz As Double = 1.0, Optional r As Double = 0.2) As SceneNode
        Return ExecuteEdit(Function() AddRoundedBoxCore(sx, sy, sz, r))
    End Function

    Private Function AddRoundedBoxCore(Optional sx As Double = 1.0, Optional sy As Double = 1.0, Optional sz As Double = 1.0, Optional r As Double = 0.2) As SceneNode
        ' The counter-based name set below replaces the name AddExtendedPrimitive picked.
        _roundedBoxCount += 1
        Dim node = AddExtendedPrimitive(SceneNode.PrimitiveType.RoundBox, {CSng(sx), CSng(sy), CSng(sz), CSng(r)})
        node.Name = "RoundedBox " & _roundedBoxCount.ToString()
        Return node
    End Function

    ''' <summary>
    ''' Adds an ellipsoid primitive to the scene. Default radii mirror the Dart
    ''' defaults.
    ''' The node is assigned a unique name, inserted under the default parent, selected
    ''' and
    ''' marked dirty.
    ''' </summary>
    Public Function AddEllipsoid(Optional rx As Double = 2.0, Optional ry As Double = 2.0, Optional rz As Double = 2.0) As SceneNode
        Return ExecuteEdit(Function() AddEllipsoidCore(rx, ry, rz))
    End Function

    Private Function AddEllipsoidCore(Optional rx As Double = 2.0, Optional ry As Double = 2.0, Optional rz As Double = 2.0) As SceneNode
        _ellipsoidCount += 1
        Dim node = AddExtendedPrimitive(SceneNode.PrimitiveType.EllipsoidBound, {CSng(rx), CSng(ry), CSng(rz)})
        node.Name = "Ellipsoid " & _ellipsoidCount.ToString()
        Return node
    End Function

    ''' <summary>
    ''' Adds an octahedron primitive to the scene. The default half‑extent matches Dart
    ''' defaults. The octahedron is assigned a unique name, inserted into the default
    ''' parent,
    ''' selected and marked dirty.
    ''' </summary>
    Public Function AddOctahedron(Optional size As Double = 2.0) As SceneNode
        Return ExecuteEdit(Function() AddOctahedronCore(size))
    End Function

    Private Function AddOctahedronCore(Optional size As Double = 2.0) As SceneNode
        _octahedronCount += 1
        Dim node = AddExtendedPrimitive(SceneNode.PrimitiveType.Octahedron, {CSng(size)})
        node.Name = "Octahedron " & _octahedronCount.ToString()
        Return node
    End Function

    ''' <summary>
    ''' Adds a round cone primitive to the scene. Two radii define the range of the
    ''' cone.
    ''' Default values mirror Dart. The primitive is assigned a unique name, inserted
    ''' under
    ''' the default parent, selected and marked dirty.
    ''' </summary>
    Public Function AddRoundCone(Optional height As Double = 2.0, Optional r1 As Double = 1.0, Optional r2 As Double = 0.5) As SceneNode
        Return ExecuteEdit(Function() AddRoundConeCore(height, r1, r2))
    End Function

    Private Function AddRoundConeCore(Optional height As Double = 2.0, Optional r1 As Double = 1.0, Optional r2 As Double = 0.5) As SceneNode
        _roundConeCount += 1
        ' roundCone kernel takes (half_h, r1, r2).
        Dim node = AddExtendedPrimitive(SceneNode.PrimitiveType.RoundCone, {CSng(height / 2.0), CSng(r1), CSng(r2)})
        node.Name = "RoundCone " & _roundConeCount.ToString()
        Return node
    End Function

    ''' <summary>
    ''' Adds a capped cone primitive to the scene. The capped cone is an open frustum
    ''' with
    ''' end caps. Default radii and height match Dart. The node is assigned a unique
    ''' name,
    ''' inserted into the default parent, selected and marked dirty.
    ''' </summary>
    Public Function AddCappedCone(Optional height As Double = 2.0, Optional r1 As Double = 1.0, Optional r2 As Double = 0.5) As SceneNode
        Return ExecuteEdit(Function() AddCappedConeCore(height, r1, r2))
    End Function

    Private Function AddCappedConeCore(Optional height As Double = 2.0, Optional r1 As Double = 1.0, Optional r2 As Double = 0.5) As SceneNode
        _cappedConeCount += 1
        ' cappedCone kernel takes (half_h, r1, r2).
        Dim node = AddExtendedPrimitive(SceneNode.PrimitiveType.CappedCone, {CSng(height / 2.0), CSng(r1), CSng(r2)})
        node.Name = "CappedCone " & _cappedConeCount.ToString()
        Return node
    End Function

    ''' <summary>
    ''' Adds a Union boolean operation node to the scene. Boolean nodes combine their
    ''' child
    ''' shapes; unions merge shapes without cutting. The node is inserted under the
    ''' default parent, selected and marked dirty.
    ''' </summary>
    Public Function AddUnion() As SceneNode
        Return ExecuteEdit(Function() AddUnionCore())
    End Function

    Private Function AddUnionCore() As SceneNode
        Return AddCsgNode("Union", SceneNode.BooleanMode.Union)
    End Function

    ''' <summary>
    ''' Adds a Subtract boolean operation node. Children of a subtraction node represent
    ''' shapes
    ''' carved out of the first child. The node is inserted under
    ''' the
    ''' default parent, selected and marked dirty.
    ''' </summary>
    Public Function AddSubtract() As SceneNode
        Return ExecuteEdit(Function() AddSubtractCore())
    End Function

    Private Function AddSubtractCore() As SceneNode
        Return AddCsgNode("Subtract", SceneNode.BooleanMode.Subtract)
    End Function

    ''' <summary>
    ''' Adds an Intersect boolean operation node which keeps only the overlap between
    ''' child
    ''' shapes. The node is inserted under the default parent,
    ''' selected and marked dirty.
    ''' </summary>
    Public Function AddIntersect() As SceneNode
        Return ExecuteEdit(Function() AddIntersectCore())
    End Function

    Private Function AddIntersectCore() As SceneNode
        Return AddCsgNode("Intersect", SceneNode.BooleanMode.Intersect)
    End Function

    ''' <summary>
    ''' Adds a smooth union boolean node. Smooth unions perform a blended union of child
    ''' shapes using a smoothing radius. The node is inserted
    ''' under
    ''' the default parent, selected and marked dirty. The default blend radius is set
    ''' to
    ''' 0.25.
    ''' </summary>
    Public Function AddSmoothUnion() As SceneNode
        Return ExecuteEdit(Function() AddSmoothUnionCore())
    End Function

    Private Function AddSmoothUnionCore() As SceneNode
        ' Create a union node and set a default smoothing radius.
        Dim node = AddCsgNode("SmoothUnion", SceneNode.BooleanMode.Union)
        node.CsgBlendRadius = 0.25F
        Return node
    End Function

    Private Function AddCsgNode(name As String, operation As SceneNode.BooleanMode) As SceneNode
        Dim node = AddNode(name)
        node.Kind = SceneNode.SceneNodeKind.Csg
        node.CsgOperation = operation
        Return node
    End Function
    ''' <summary>
    ''' Not wrapped in an edit. Callers reach it only through ExecuteEdit.
    ''' </summary>
    Private Function AddNode(name As String) As SceneNode
        Dim newNode As New SceneNode(name)
        ' Insert the node into the default parent, select it, notify listeners and mark as dirty.
        GetDefaultParent().Children.Add(newNode)
        SelectedNode = newNode
        RaiseEvent SceneStructureChanged(Me, EventArgs.Empty)
        IsDirty = True
        Return newNode
    End Function


    ''' <summary>
    ''' Always returns the first root. If no root exists it adds one, and outside a command that
    ''' addition marks the scene dirty.
    ''' </summary>
    Public Function GetDefaultParent() As SceneNode
        If RootNodes.Count = 0 Then
            ' Ensure that the scene always has at least one root.
            RootNodes.Add(New SceneNode("Scene Root"))
        End If
        Return RootNodes(0)
    End Function

    Public Function IsRoot(node As SceneNode) As Boolean
        ' Only direct members of RootNodes count as roots; nested nodes never do.
        Return node IsNot Nothing AndAlso RootNodes.Contains(node)
    End Function

    ''' <summary>
    ''' Removes the currently selected scene graph node, if the selection is not a root
    ''' node. The node is detached from its parent, which then becomes the selection.
    ''' Returns True when the node was removed, False otherwise.
    ''' </summary>
    Public Function RemoveSelected() As Boolean
        Return ExecuteEdit(Function() RemoveSelectedCore())
    End Function

    Private Function RemoveSelectedCore() As Boolean
        ' Roots are never removed. After removal the parent becomes the selection.
        If SelectedNode Is Nothing OrElse IsRoot(SelectedNode) Then Return False
        Dim parent = FindParent(SelectedNode)
        If parent Is Nothing Then Return False
        Dim removed = parent.Children.Remove(SelectedNode)
        If removed Then
            SelectedNode = parent
            RaiseEvent SceneStructureChanged(Me, EventArgs.Empty)
            ' Sicherstellen, dass das ganze Fenster weiß, dass sich die Szene geändert hat.
            IsDirty = True
        End If
        Return removed
    End Function

    ''' <summary>
    ''' Returns the parent node of the given scene graph node. Returns Nothing if the node
    ''' is a
    ''' root or not present in the scene graph.
    ''' </summary>
    ''' <param name="node">The node whose parent to locate.</param>
    ''' <returns>The parent node, or Nothing.</returns>
    Public Function GetParent(node As SceneNode) As SceneNode
        Return FindParent(node)
    End Function

    ''' <summary>
    ''' Computes the world matrix for the given node by delegating to the scene graph's
    ''' GetWorldMatrix implementation. Returns identity if the node is not found.
    ''' </summary>
    ''' <param name="node">The node to compute the world matrix for.</param>
    ''' <returns>The world matrix, or identity if node is not found.</returns>
    Public Function GetWorldMatrix(node As SceneNode) As System.Numerics.Matrix4x4
        Return SceneTransforms.GetWorldMatrix(RootNodes, node)
    End Function

    ''' <summary>
    ''' Computes the world matrix of the parent of the given node. If the node has no
    ''' parent
    ''' (root or not found), returns identity.
    ''' </summary>
    ''' <param name="node">The node whose parent’s world matrix to compute.</param>
    ''' <returns>The parent’s world matrix or identity.</returns>
    Public Function GetParentWorldMatrix(node As SceneNode) As System.Numerics.Matrix4x4
        Dim parent = GetParent(node)
        If parent IsNot Nothing Then
            Return GetWorldMatrix(parent)
        End If
        Return System.Numerics.Matrix4x4.Identity
    End Function

    ''' <summary>
    ''' Finds the parent of a node within the scene graph by searching through the root
    ''' nodes
    ''' recursively. Returns Nothing if the target has no parent (e.g. root) or is not in
    ''' the
    ''' graph.
    ''' </summary>
    ''' <param name="target">The node whose parent to find.</param>
    ''' <returns>The parent node, or Nothing if none.</returns>
    Private Function FindParent(target As SceneNode) As SceneNode
        ' A depth-first search by reference. Returns Nothing both for roots and for nodes not in
        ' the graph, which is why the attachment checks also test IsRoot.
        For Each rootNode In RootNodes
            Dim parent = FindParentRecursive(rootNode, target)
            If parent IsNot Nothing Then
                Return parent
            End If
        Next
        Return Nothing
    End Function

    Private Function FindParentRecursive(current As SceneNode, target As SceneNode) As SceneNode
        For Each child In current.Children
            If ReferenceEquals(child, target) Then
                Return current
            End If
            Dim parent = FindParentRecursive(child, target)
            If parent IsNot Nothing Then
                Return parent
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Counts scene graph nodes. When <paramref name="excludeRoots"/> is True, the scene
    ''' roots themselves are not counted — only the content inside them.
    ''' </summary>
    Public Function CountObjects(excludeRoots As Boolean) As Integer
        ' For example, one root with two children, one of which has three children of its own,
        ' gives 5 with excludeRoots and 6 without.
        Dim count = 0
        For Each root In RootNodes
            If excludeRoots Then
                For Each child In root.Children
                    count += CountSubtree(child)
                Next
            Else
                count += CountSubtree(root)
            End If
        Next
        Return count
    End Function

    ''' <summary>
    ''' Counts every node in a subtree, including the node itself.
    ''' </summary>
    Public Function CountSubtree(node As SceneNode) As Integer
        If node Is Nothing Then Return 0
        Dim count = 1
        For Each child In node.Children
            count += CountSubtree(child)
        Next
        Return count
    End Function

    ''' <summary>
    ''' Copies the currently selected scene graph node into a clipboard field. The copy is
    ''' performed using the node’s DeepClone method, which copies the node and all its
    ''' children. Only non‑root nodes can be copied; to copy a primitive, select it and
    ''' choose Copy. Returns True when a node was copied, False otherwise.
    ''' </summary>
    Public Function CopySelected() As Boolean
        ' Copying is not an edit and does not mark the scene dirty. The clone is taken now, so
        ' later changes to the source do not reach the paste.
        If SelectedNode Is Nothing OrElse IsRoot(SelectedNode) Then Return False
        _clipboard = SelectedNode.DeepClone(False)
        OnPropertyChanged(NameOf(CanPaste))
        Return True
    End Function

    ''' <summary>
    ''' Inserts the previously copied node (see CopySelected) as a child of the currently
    ''' selected node, or of the default parent when nothing is selected. If no clipboard
    ''' is available, nothing is pasted and Nothing is returned. A copy of the clipboard
    ''' node is created via DeepClone
    ''' to prevent shared references. If the paste succeeds, the new node becomes
    ''' selected. Returns the pasted node or Nothing.
    ''' </summary>
    Public Function PasteAsChild() As SceneNode
        Return ExecuteEdit(Function() PasteAsChildCore())
    End Function

    Private Function PasteAsChildCore() As SceneNode
        If _clipboard Is Nothing Then Return Nothing
        ' The selected node becomes the parent, whatever its kind.
        Dim parent As SceneNode = SelectedNode
        If parent Is Nothing Then parent = Me.GetDefaultParent()
        ' The clipboard is cloned on each paste, so repeated pastes never share nodes. The copy
        ' keeps the clipboard's name unchanged.
        Dim copy As SceneNode = _clipboard.DeepClone(False)
        parent.Children.Add(copy)
        SelectedNode = copy
        RaiseEvent SceneStructureChanged(Me, EventArgs.Empty)
        IsDirty = True
        Return copy
    End Function
    ''' <summary>
    ''' Inserts an existing node into the scene. If parent is Nothing, the node
    ''' is added to the default parent. A parent that is not attached to the scene
    ''' is rejected.
    ''' </summary>
    ''' <param name="node">The node to insert.</param>
    ''' <param name="parent">The parent node into which the node should be inserted.</param>
    ''' <returns>The inserted node.</returns>
    Public Function InsertNode(node As SceneNode, parent As SceneNode) As SceneNode
        ' Checked before the edit opens, so a null node creates no history state.
        If node Is Nothing Then Throw New ArgumentNullException(NameOf(node))
        Return ExecuteEdit(Function()
                               Dim destination = If(parent, Me.GetDefaultParent())
                               ' A detached destination is refused, because nodes added under it
                               ' would not belong to the scene.
                               If Not Me.IsRoot(destination) AndAlso FindParent(destination) Is Nothing Then
                                   Throw New InvalidOperationException("Choose an attached parent for the new object.")
                               End If
                               destination.Children.Add(node)
                               SelectedNode = node
                               RaiseEvent SceneStructureChanged(Me, EventArgs.Empty)
                               IsDirty = True
                               Return node
                           End Function)
    End Function
    ''' <summary>
    ''' Moves the children of the selected node (or of the default parent when nothing
    ''' is selected) into a new group node, which is then added under that node and
    ''' selected. Returns the new node or Nothing if there are no children to group.
    ''' </summary>
    Public Function GroupSelectedChildren(groupName As String) As SceneNode
        Return ExecuteEdit(Function() GroupSelectedChildrenCore(groupName))
    End Function

    ''' <summary>
    ''' Creates an empty group under the specified parent, which must be attached to
    ''' the scene. The new group is added to the parent and selected. Returns the
    ''' created group node.
    ''' </summary>
    Public Function CreateEmptyGroup(parent As SceneNode) As SceneNode
        Return ExecuteEdit(Function()
                               If parent Is Nothing OrElse (Not IsRoot(parent) AndAlso FindParent(parent) Is Nothing) Then Throw New InvalidOperationException("Choose an attached parent for the new group.")
                               Dim group = New SceneNode(NextGroupName(parent))
                               parent.Children.Add(group)
                               SelectedNode = group
                               RaiseEvent SceneStructureChanged(Me, EventArgs.Empty)
                               IsDirty = True
                               Return group
                           End Function)
    End Function
    Public Function WrapNodeInGroup(node As SceneNode) As SceneNode
        Return ExecuteEdit(Function()
                               If node Is Nothing OrElse IsRoot(node) Then Throw New InvalidOperationException("Choose an attached object to group.")
                               Dim parent = FindParent(node)
                               If parent Is Nothing Then Throw New InvalidOperationException("Choose an attached object to group.")
                               ' The index is read before removal so the group takes the node's
                               ' place and sibling order stays the same.
                               Dim index = parent.Children.IndexOf(node)
                               ' The group takes over the node's boolean and smoothing settings so
                               ' the parent combines it as it combined the node. The node is then
                               ' reset to a plain union so these settings are not applied twice.
                               Dim group = New SceneNode(NextGroupName(parent)) With {.BooleanOperation = node.BooleanOperation, .SmoothingRadius = node.SmoothingRadius, .SmoothingShape = node.SmoothingShape, .SmoothingSteps = node.SmoothingSteps, .EdgeSoftness = node.EdgeSoftness, .SmoothingMaterialBlend = node.SmoothingMaterialBlend, .SmoothingMaterialWidth = node.SmoothingMaterialWidth}
                               node.BooleanOperation = SceneNode.BooleanMode.Union
                               node.SmoothingRadius = 0.0F
                               node.EdgeSoftness = 0.0F
                               node.SmoothingMaterialWidth = 0.0F
                               parent.Children.RemoveAt(index)
                               group.Children.Add(node)
                               parent.Children.Insert(index, group)
                               SelectedNode = group
                               RaiseEvent SceneStructureChanged(Me, EventArgs.Empty)
                               IsDirty = True
                               Return group
                           End Function)
    End Function

    Private Shared Function NextGroupName(parent As SceneNode) As String
        Dim baseName = "Group"
        Dim index = 2
        ' Case-insensitive. For example, with "Group" and "group 2" present, the result is "Group
        ' 3".
        While parent.Children.Any(Function(child) String.Equals(child.Name, baseName, StringComparison.OrdinalIgnoreCase))
            baseName = "Group " & index.ToString()
            index += 1
        End While
        Return baseName
    End Function

    Private Function GroupSelectedChildrenCore(groupName As String) As SceneNode
        Dim parent = If(SelectedNode, GetDefaultParent())
        ' An empty parent returns Nothing. No change means CommitEdit adds no history entry.
        If parent.Children.Count = 0 Then Return Nothing
        If parent.Kind = SceneNode.SceneNodeKind.Primitive Then
            Throw New NotSupportedException("Grouping children of a primitive requires an explicit operand operation.")
        End If
        Dim newGroup As New SceneNode(groupName)
        ' Under a CSG parent, the group repeats the parent's operation and blend settings, so its
        ' children keep combining the same way.
        If parent.Kind = SceneNode.SceneNodeKind.Csg Then
            newGroup.Kind = parent.Kind
            newGroup.CsgOperation = parent.CsgOperation
            newGroup.CsgBlendRadius = parent.CsgBlendRadius
            newGroup.CsgBlendShape = parent.CsgBlendShape
            newGroup.CsgBlendSteps = parent.CsgBlendSteps
            newGroup.CsgEdgeSoftness = parent.CsgEdgeSoftness
            newGroup.CsgMaterialBlend = parent.CsgMaterialBlend
            newGroup.CsgMaterialWidth = parent.CsgMaterialWidth
        End If
        ' Collect children
        Dim children As New List(Of SceneNode)
        ' The children are copied out first because the collection is cleared before they are
        ' moved.
        For Each child In parent.Children
            children.Add(child)
        Next
        parent.Children.Clear()
        For Each ch In children
            newGroup.Children.Add(ch)
        Next
        parent.Children.Add(newGroup)
        SelectedNode = newGroup
        RaiseEvent SceneStructureChanged(Me, EventArgs.Empty)
        IsDirty = True
        Return newGroup
    End Function

    ''' <summary>
    ''' Performs a one‑level ungroup by removing the selected group node and moving its
    ''' children one level up. Only non-root group nodes are
    ''' eligible for ungrouping. After ungrouping, the group node is removed.
    ''' Returns True if the group was ungrouped.
    ''' </summary>
    Public Function UngroupSelected() As Boolean
        Return ExecuteEdit(Function() UngroupSelectedCore())
    End Function

    ''' <summary>
    ''' Every refusal check runs before any mutation. A group that cannot be dissolved without
    ''' changing the result throws while the graph is still untouched.
    ''' </summary>
    Private Function UngroupSelectedCore() As Boolean
        If SelectedNode Is Nothing OrElse IsRoot(SelectedNode) Then Return False
        Dim group = SelectedNode
        If group.Kind <> SceneNode.SceneNodeKind.Group Then Return False
        Dim parent = FindParent(group)
        If parent Is Nothing Then Return False
        Dim children = group.Children.ToArray()
        Dim insertionIndex As Integer
        If group.Deformation.IsNone AndAlso group.SelfSmoothRadius = 0.0F AndAlso group.SelfFieldModeValue = 0 Then
        Else
            Throw New NotSupportedException("This group has surface modifiers. Remove its modifiers before ungrouping.")
        End If
        If group.Animation.IsEmpty AndAlso group.Dolly Is Nothing AndAlso group.SkinRoot = Guid.Empty Then
        Else
            Throw New NotSupportedException("This group has animation or a skin binding. Remove that binding or animation before ungrouping.")
        End If
        ' The children's world transforms are baked in below. If the group carries a non-identity
        ' transform, any animated child would have its keys reinterpreted in new local space.
        If group.Transform.ToMatrix() <> Matrix4x4.Identity AndAlso children.Any(Function(child) Not child.Animation.IsEmpty OrElse child.Dolly IsNot Nothing) Then
            Throw New NotSupportedException("Ungrouping this transformed group would change its children's animation. Keep the group or remove those keys first.")
        End If
        ' With several children the group can only be dissolved when it is a plain union with no
        ' smoothing, and neither the group nor any child uses an ordered operation. It must also
        ' not sit under a CSG parent, where inserting extra operands would change the parent's
        ' result.
        If children.Length > 1 Then
            If parent.Kind <> SceneNode.SceneNodeKind.Csg AndAlso group.BooleanOperation = SceneNode.BooleanMode.Union AndAlso
               group.SmoothingRadius = 0.0F AndAlso group.SmoothingMaterialWidth = 0.0F AndAlso
               Not children.Any(Function(child) child.BooleanOperation <> SceneNode.BooleanMode.Union OrElse
                child.SmoothingRadius <> 0.0F OrElse child.SmoothingMaterialWidth <> 0.0F) Then
            Else
                Throw New NotSupportedException("This group has ordered CSG operations. Move its children individually before removing it.")
            End If
        End If
        For Each child In children
            ' The world matrix is read while the child is still inside the group, so it includes
            ' the group's transform. The local transform computed against the parent only becomes
            ' correct once the group is removed below.
            PreserveWorldTransform(child, GetWorldMatrix(child), parent)
            ' A hidden group hides its children, so each child stays visible only if both it and
            ' the group were visible.
            child.IsVisible = child.IsVisible AndAlso group.IsVisible
        Next
        ' A single child takes the group's place as the operand, so it inherits the group's
        ' boolean and smoothing settings.
        If children.Length = 1 Then
            children(0).BooleanOperation = group.BooleanOperation
            children(0).SmoothingRadius = group.SmoothingRadius
            children(0).SmoothingShape = group.SmoothingShape
            children(0).SmoothingSteps = group.SmoothingSteps
            children(0).EdgeSoftness = group.EdgeSoftness
            children(0).SmoothingMaterialBlend = group.SmoothingMaterialBlend
            children(0).SmoothingMaterialWidth = group.SmoothingMaterialWidth
        End If
        ' The children are inserted at the group's former index in their original order. For
        ' example, parent [X, G, Y] with G holding [a, b] becomes [X, a, b, Y].
        insertionIndex = parent.Children.IndexOf(group)
        parent.Children.RemoveAt(insertionIndex)
        ' Insert the group's children (in order) into the parent at the
        ' removal index.
        For Each ch In children
            parent.Children.Insert(insertionIndex, ch)
            insertionIndex += 1
        Next
        ' Select the only child, or the parent when there are several.
        SelectedNode = If(children.Length = 1, children(0), parent)
        RaiseEvent SceneStructureChanged(Me, EventArgs.Empty)
        IsDirty = True
        Return True
    End Function

    ''' <summary>
    ''' Returns True if node lies within the subtree of candidateAncestor, including
    ''' candidateAncestor itself.
    ''' </summary>
    Private Function IsDescendantOf(candidateAncestor As SceneNode, node As SceneNode) As Boolean
        If candidateAncestor Is Nothing OrElse node Is Nothing Then Return False
        If ReferenceEquals(candidateAncestor, node) Then Return True
        For Each ch In candidateAncestor.Children
            If IsDescendantOf(ch, node) Then Return True
        Next
        Return False
    End Function

    Public Function MoveNode(node As SceneNode, newParent As SceneNode,
                              Optional insertIndex As Integer = -1,
                              Optional preserveWorld As Boolean = True) As Boolean
        Return ExecuteEdit(Function() MoveNodeCore(node, newParent, insertIndex, preserveWorld))
    End Function

    Private Function MoveNodeCore(node As SceneNode, newParent As SceneNode,
                              Optional insertIndex As Integer = -1,
                              Optional preserveWorld As Boolean = True) As Boolean
        If node Is Nothing Then Return False
        If newParent Is Nothing Then newParent = GetDefaultParent()
        If IsRoot(node) Then Return False
        ' Do not allow root nodes to be reparented — they have no parent in SceneGraph
        ' and the UI represents them as Root drop targets.
        If Not IsRoot(newParent) AndAlso FindParent(newParent) Is Nothing Then Return False
        ' Reject cycle: newParent must not be within node's subtree.
        If IsDescendantOf(node, newParent) Then Return False
        Dim oldParent = FindParent(node)
        If oldParent Is Nothing Then Return False
        ' Skip no-op: already at the requested position.
        If ReferenceEquals(oldParent, newParent) AndAlso insertIndex < 0 Then Return False
        If ReferenceEquals(oldParent, newParent) Then
            Dim currentIndex = oldParent.Children.IndexOf(node)
            ' When dropping within the same parent, adjust the insert index to
            ' account for the node's removal before reinsertion. If the
            ' adjusted index equals the original index, there is no change.
            If insertIndex > currentIndex Then insertIndex -= 1
            If insertIndex = currentIndex Then Return False
        End If
        ' The world matrix must be read before the node is detached, because GetWorldMatrix
        ' searches from the roots. The local transform is only rewritten when the parent actually
        ' changes.
        If preserveWorld AndAlso Not ReferenceEquals(oldParent, newParent) Then
            PreserveWorldTransform(node, GetWorldMatrix(node), newParent)
        End If
        ' Detach from old parent.
        If Not oldParent.Children.Remove(node) Then Return False
        ' Attach at requested position or append.
        If insertIndex < 0 OrElse insertIndex > newParent.Children.Count Then
            newParent.Children.Add(node)
        Else
            newParent.Children.Insert(insertIndex, node)
        End If
        SelectedNode = node
        RaiseEvent SceneStructureChanged(Me, EventArgs.Empty)
        IsDirty = True
        Return True
    End Function
    ''' <summary>
    ''' Produces a deep clone of the selected node and appends it as the last child of
    ''' the original node's parent. If the selection is null or the node has no parent (e.g.
    ''' root), nothing is duplicated and Nothing is returned. The duplicated node is
    ''' deep‑cloned via DeepClone(False). The duplicated node is selected after insertion.
    ''' </summary>
    Public Function DuplicateSelectedAsSibling() As SceneNode
        Return ExecuteEdit(Function() DuplicateSelectedAsSiblingCore())
    End Function
    Private Function DuplicateSelectedAsSiblingCore() As SceneNode
        If SelectedNode Is Nothing Then Return Nothing
        If IsRoot(SelectedNode) Then Return Nothing
        Dim parent = FindParent(SelectedNode)
        If parent Is Nothing Then Return Nothing
        Return DuplicateToParent(SelectedNode, parent)
    End Function

    ''' <summary>
    ''' Duplicates a specific node and inserts it as the last child of newParent.
    ''' The duplicate is deep-cloned (children included), named by GenerateCopyName,
    ''' selected, and causes a SceneStructureChanged event.
    ''' </summary>
    Public Function DuplicateToParent(source As SceneNode, newParent As SceneNode) As SceneNode
        Return ExecuteEdit(Function() DuplicateToParentCore(source, newParent))
    End Function

    Private Function DuplicateToParentCore(source As SceneNode, newParent As SceneNode) As SceneNode
        If source Is Nothing OrElse newParent Is Nothing Then Return Nothing
        ' Reject if newParent is not root or attached to the graph.
        If Not IsRoot(newParent) AndAlso FindParent(newParent) Is Nothing Then Return Nothing
        Dim clone As SceneNode = source.DeepClone(False)
        ' World placement is only recomputed when the target parent differs from the source's
        ' parent. A sibling duplicate keeps the same local transform.
        If Not ReferenceEquals(FindParent(source), newParent) Then
            PreserveWorldTransform(clone, GetWorldMatrix(source), newParent)
        End If
        ' Named against the target parent's children. For example, "Box" becomes "Box Copy", then
        ' "Box Copy 2".
        clone.Name = GenerateCopyName(source.Name, newParent)
        newParent.Children.Add(clone)
        SelectedNode = clone
        RaiseEvent SceneStructureChanged(Me, EventArgs.Empty)
        IsDirty = True
        Return clone
    End Function

    ''' <summary>
    ''' Duplicates a specific node and inserts it at insertIndex within newParent.
    ''' </summary>
    Public Function DuplicateToParent(source As SceneNode, newParent As SceneNode, insertIndex As Integer) As SceneNode
        Return ExecuteEdit(Function() DuplicateToParentCore(source, newParent, insertIndex))
    End Function

    Private Function DuplicateToParentCore(source As SceneNode, newParent As SceneNode, insertIndex As Integer) As SceneNode
        If source Is Nothing OrElse newParent Is Nothing Then Return Nothing
        If Not IsRoot(newParent) AndAlso FindParent(newParent) Is Nothing Then Return Nothing
        Dim clone As SceneNode = source.DeepClone(False)
        If Not ReferenceEquals(FindParent(source), newParent) Then
            PreserveWorldTransform(clone, GetWorldMatrix(source), newParent)
        End If
        clone.Name = GenerateCopyName(source.Name, newParent)
        ' An out-of-range index appends instead of throwing.
        If insertIndex < 0 OrElse insertIndex > newParent.Children.Count Then
            newParent.Children.Add(clone)
        Else
            newParent.Children.Insert(insertIndex, clone)
        End If
        SelectedNode = clone
        RaiseEvent SceneStructureChanged(Me, EventArgs.Empty)
        IsDirty = True
        Return clone
    End Function
    ''' <summary>
    ''' Generates a new unique name for a copied node based on the base name. The first
    ''' candidate is "Name Copy"; if a sibling already has that name (ignoring case),
    ''' this produces "Name Copy 2", "Name Copy 3", etc. until a unique name is found.
    ''' </summary>
    Private Function GenerateCopyName(baseName As String, parent As SceneNode) As String
        Dim newName = baseName & " Copy"
        Dim number As Integer = 2
        ' Case-insensitive, matching NextGroupName.
        While parent.Children.Any(Function(c) String.Equals(c.Name, newName, StringComparison.OrdinalIgnoreCase))
            newName = baseName & " Copy " & number.ToString()
            number += 1
        End While
        Return newName
    End Function
    ''' <summary>
    ''' System.Numerics uses row vectors, so world = local * parentWorld, and therefore local =
    ''' world * inverse(parentWorld). For example, with the parent translated by (5,0,0) and the
    ''' node's world position at (7,0,0), the new local translation is (2,0,0).
    ''' </summary>
    Private Sub PreserveWorldTransform(node As SceneNode, world As Matrix4x4, newParent As SceneNode)
        Dim parentWorld As Matrix4x4 = GetWorldMatrix(newParent)
        Dim inverseParent As Matrix4x4
        ' A parent with a non-finite or singular world matrix, such as one with zero scale, cannot
        ' be inverted, so the move or duplicate is refused.
        If Not SceneCompiler.MatrixFinite(parentWorld) OrElse
           Not Matrix4x4.Invert(parentWorld, inverseParent) Then
            Throw New InvalidOperationException("The destination parent transform must be finite and invertible.")
        End If
        Dim message As String = Nothing
        ' TrySetMatrix may reject a matrix its transform cannot represent. Its message is then
        ' raised, and the surrounding edit rolls back.
        If Not node.Transform.TrySetMatrix(world * inverseParent, message, True) Then
            Throw New NotSupportedException(message)
        End If
    End Sub

    ''' <summary>
    ''' Applies a scene change as exactly one undoable edit. A rejected change leaves the
    ''' graph unchanged and does not clear or mutate the redo stack.
    ''' </summary>
    Public Sub ApplyEdit(change As Action)
        ' Checked before any edit opens, so a null change leaves history untouched.
        If change Is Nothing Then Throw New ArgumentNullException(NameOf(change))
        ExecuteEdit(Function()
                        change()
                        Return True
                    End Function)
    End Sub
    ''' <summary>
    ''' Runs a change as one undoable step. A call made while another command is running (depth
    ''' above zero) executes inline and joins the outer step. For example, AddSphere() reaches
    ''' AddSphere(2.0), which runs inline, so the two produce one history entry rather than two.
    ''' </summary>
    Private Function ExecuteEdit(Of T)(change As Func(Of T)) As T
        ' Nested calls skip validation, commit and cancel here. The outermost ExecuteEdit
        ' validates and commits after the whole change, and on any failure cancels everything the
        ' nested calls did.
        If _commandEditDepth > 0 Then Return change()
        ' A direct command must not be merged into an editor continuity gesture.
        CommitEdit()
        ' CommitEdit just above ended any pending edit, so BeginEdit always opens a fresh snapshot
        ' at this point.
        BeginEdit()
        _commandEditDepth += 1
        Try
            Dim result = change()
            ' Validation runs before the commit, so a tree that fails ValidateTree is rolled back
            ' by CancelEdit and never reaches the undo stack.
            SceneCompiler.ValidateTree(RootNodes)
            CommitEdit()
            Return result
        Catch
            ' Restores the scene from the snapshot taken at BeginEdit. The exception is then
            ' rethrown, so callers see the failure and the graph is back to its state before the
            ' change.
            CancelEdit()
            Throw
        Finally
            ' Runs in Finally so the depth returns to zero even when the change or the restore
            ' throws. Otherwise every later command would run as a nested one and never commit.
            _commandEditDepth -= 1
        End Try
    End Function
    ''' <summary>
    ''' Creates a deep clone of the current scene graph. The returned list contains
    ''' clones of all root nodes. The original scene remains unchanged.
    ''' </summary>
    Private Function CreateSnapshot() As List(Of SceneNode)
        ' Validate the scene before creating a snapshot to detect any
        ' potential cycles before deep cloning.
        SceneCompiler.ValidateTree(RootNodes)
        Dim clones As New List(Of SceneNode)()
        For Each root In RootNodes
            clones.Add(root.DeepClone(True))
        Next
        Return clones
    End Function

    ' Exposes a deep copy of the current document for callers outside the
    ' view model, such as exporters that need the scene graph rather than
    ' a baked SDF.
    Public Function GetSnapshot() As List(Of SceneNode)
        ' Returns clones, so callers may change them without affecting the document or its
        ' history.
        Return CreateSnapshot()
    End Function

    ''' <summary>
    ''' The stored revision is the one before the edit, so undoing or cancelling restores the
    ''' matching dirty state.
    ''' </summary>
    Private Function CaptureHistory() As HistoryEntry
        Return New HistoryEntry With {
            .Snapshot = SceneHistorySnapshot.Capture(RootNodes),
            .Revision = _currentRevision,
            .SelectionId = If(SelectedNode Is Nothing, CType(Nothing, Guid?), Me.SelectedNode.NodeId)
        }
    End Function

    ''' <summary>
    ''' Returns False when an edit is already open. In that case the caller does not own the edit
    ''' and should not commit or cancel it by id.
    ''' </summary>
    Public Function BeginEdit() As Boolean
        If IsEditing Then Return False
        _pendingEdit = CaptureHistory()
        ' A new id for each edit lets CommitEdit and CancelEdit ignore callers holding an older
        ' id.
        _CurrentEditId = Guid.NewGuid()
        NotifyHistoryMemory()
        OnPropertyChanged(NameOf(CanUndo))
        OnPropertyChanged(NameOf(CanRedo))
        Return True
    End Function

    ''' <summary>
    ''' An expected edit id lets a caller commit only the edit it began. A stale id from an earlier
    ''' gesture is ignored and cannot end a newer edit.
    ''' </summary>
    Public Sub CommitEdit(Optional expectedEditId As Guid? = Nothing)
        If expectedEditId.HasValue AndAlso expectedEditId.Value <> CurrentEditId Then Return
        If _pendingEdit Is Nothing Then Return
        Dim entry = _pendingEdit
        Dim after = SceneHistorySnapshot.Capture(RootNodes)
        _pendingEdit = Nothing
        _CurrentEditId = Guid.Empty
        ' The change left the scene as it was, so no entry is pushed. The revision goes back to
        ' the value captured before the edit. The dirty flag then returns to its earlier state,
        ' even though node handlers issued new revisions during the edit.
        If entry.Snapshot.Matches(after) Then
            _currentRevision = entry.Revision
            UpdateDirtyState()
            OnPropertyChanged(NameOf(CanUndo))
            OnPropertyChanged(NameOf(CanRedo))
            NotifyHistoryMemory()
            Return
        End If
        ' A real change pushes the before-state and clears redo, since the redo states branch from
        ' a scene that no longer exists.
        _undoStack.Push(entry)
        _redoStack.Clear()
        TrimHistory(_undoStack, _redoStack)
        ' A new revision is issued after the push. Undoing this entry later restores the entry's
        ' older revision, which compares equal to the saved one if that was the last save.
        MarkDirty()
        OnPropertyChanged(NameOf(CanUndo))
        OnPropertyChanged(NameOf(CanRedo))
        NotifyHistoryMemory()
    End Sub

    ''' <summary>
    ''' The pending state is cleared before the restore, so the restore cannot commit the scene
    ''' being discarded.
    ''' </summary>
    Public Sub CancelEdit(Optional expectedEditId As Guid? = Nothing)
        If expectedEditId.HasValue AndAlso expectedEditId.Value <> CurrentEditId Then Return
        If _pendingEdit Is Nothing Then Return
        Dim entry = _pendingEdit
        _pendingEdit = Nothing
        _CurrentEditId = Guid.Empty
        RestoreFromSnapshot(entry)
    End Sub
    ''' <summary>
    ''' Drops the oldest entries until the retained bytes fit the budget and both stacks together
    ''' hold at most 100 entries. The opposite stack is emptied from its bottom first, then the
    ''' preferred one. If a single entry alone exceeds the budget, the preferred stack can end up
    ''' empty too.
    ''' </summary>
    Private Sub TrimHistory(preferred As Stack(Of HistoryEntry), opposite As Stack(Of HistoryEntry))
        Dim retained = HistoryRetainedBytes
        ' The pending edit is not counted here. The loop stops as soon as both stacks are empty.
        While retained > HistoryByteBudget OrElse _undoStack.Count + _redoStack.Count > MaximumHistoryEntries
            Dim stack = If(opposite.Count > 0, opposite, preferred)
            If stack.Count = 0 Then Exit While
            ' Stack.ToArray lists the top first, so the last element is the oldest entry. For
            ' example, stack A (bottom), B, C (top) gives [C, B, A]. A is dropped, and B then C
            ' are pushed back in that order.
            Dim entries = stack.ToArray()
            retained -= entries(entries.Length - 1).Snapshot.RetainedBytes
            stack.Clear()
            For index = entries.Length - 2 To 0 Step -1
                stack.Push(entries(index))
            Next
        End While
    End Sub
    Private Sub NotifyHistoryMemory()
        OnPropertyChanged(NameOf(HistoryRetainedBytes))
        OnPropertyChanged(NameOf(PendingEditBytes))
    End Sub
    ''' <summary>
    ''' The caller must clear _pendingEdit before calling this. The SelectedNode setter below would
    ''' otherwise commit the restored scene as a new edit.
    ''' </summary>
    Private Sub RestoreFromSnapshot(entry As HistoryEntry)
        Dim roots = entry.Snapshot.Restore()
        ' While this flag is set the document handlers ignore the Clear and Add calls. Those calls
        ' therefore neither issue a new revision nor mark the scene dirty.
        _restoring = True
        Try
            RootNodes.Clear()
            For Each root In roots
                RootNodes.Add(root)
            Next
            ' Restored roots are new objects, so the handlers must move to them. Otherwise later
            ' edits to the visible scene would go unobserved.
            RefreshSubscriptions()
            ' Taking the entry's revision is what makes undoing back to the last save report
            ' clean again.
            _currentRevision = entry.Revision
            ' Selection is stored by NodeId because the restored nodes are clones. A selected node
            ' that no longer exists in the restored scene leaves nothing selected.
            Me.SelectedNode = If(entry.SelectionId Is Nothing, Nothing,
                FindById(RootNodes, entry.SelectionId.Value))
            UpdateDirtyState()
        Finally
            _restoring = False
        End Try
        ' Signal UI listeners (TreeView & property grid) that the scene
        ' structure has been updated. When the root collection is replaced
        ' entirely (ReplaceScene) property change notifications for the
        ' RootNodes property ensure binding updates. When nodes are
        ' added/removed in place the individual events below keep the UI
        ' synchronized. Also notify about RootNodes (if replaced).
        RaiseEvent SceneStructureChanged(Me, EventArgs.Empty)
        OnPropertyChanged(NameOf(RootNodes))
        ' UI commands (undo/redo) need to be refreshed.
        OnPropertyChanged(NameOf(CanUndo))
        OnPropertyChanged(NameOf(CanRedo))
        NotifyHistoryMemory()
    End Sub


    Public Function TryUndo() As Boolean
        ' A pending edit is committed first so that it becomes the step this undo reverts.
        CommitEdit()
        If _undoStack.Count = 0 Then Return False
        ' The current state goes onto redo before the restore. Trimming prefers to drop the oldest
        ' undo entries so that the redo just pushed survives.
        Dim current = CaptureHistory()
        Dim previous = _undoStack.Pop()
        _redoStack.Push(current)
        TrimHistory(_redoStack, _undoStack)
        RestoreFromSnapshot(previous)
        Return True
    End Function

    Public Function TryRedo() As Boolean
        CommitEdit()
        If _redoStack.Count = 0 Then Return False
        Dim current = CaptureHistory()
        Dim nextState = _redoStack.Pop()
        ' The mirror image of TryUndo. Trimming prefers to drop redo entries from the bottom,
        ' which are the states farthest ahead.
        _undoStack.Push(current)
        TrimHistory(_undoStack, _redoStack)
        RestoreFromSnapshot(nextState)
        Return True
    End Function
    ''' <summary>
    ''' Handlers are rebuilt from RootNodes on each call. Nodes removed from the graph stop marking
    ''' the scene dirty, and newly added ones start.
    ''' </summary>
    Private Sub RefreshSubscriptions()
        For Each node In _observedNodes
            RemoveHandler node.PropertyChanged, AddressOf DocumentNodeChanged
        Next
        For Each collection In _observedCollections
            RemoveHandler collection.CollectionChanged, AddressOf DocumentCollectionChanged
        Next
        _observedNodes.Clear()
        _observedCollections.Clear()
        ObserveCollection(RootNodes)
    End Sub
    Private Sub ObserveCollection(collection As ObservableCollection(Of SceneNode))
        ' The HashSet checks ensure a collection or node reached twice is subscribed once, and
        ' they stop the recursion from looping.
        If collection Is Nothing OrElse Not _observedCollections.Add(collection) Then Return
        AddHandler collection.CollectionChanged, AddressOf DocumentCollectionChanged
        For Each node In collection
            If node Is Nothing OrElse Not _observedNodes.Add(node) Then Continue For
            AddHandler node.PropertyChanged, AddressOf DocumentNodeChanged
            ObserveCollection(node.Children)
        Next
    End Sub
    ''' <summary>
    ''' Every node property change issues a new revision. Inside a command, CommitEdit later
    ''' collapses these revisions to one, or back to the old one if nothing changed.
    ''' </summary>
    Private Sub DocumentNodeChanged(sender As Object, e As PropertyChangedEventArgs)
        If _restoring Then Return
        MarkDirty()
        If e.PropertyName = NameOf(SceneNode.Children) Then RefreshSubscriptions()
        RaiseEvent SceneStructureChanged(Me, EventArgs.Empty)
    End Sub
    Private Sub DocumentCollectionChanged(sender As Object, e As Collections.Specialized.NotifyCollectionChangedEventArgs)
        If _restoring Then Return
        ' Resubscribing comes before marking, so nodes added by this very change are already
        ' observed.
        RefreshSubscriptions()
        MarkDirty()
        RaiseEvent SceneStructureChanged(Me, EventArgs.Empty)
    End Sub
    ''' <summary>
    ''' Depth-first; the first node with a matching id wins.
    ''' </summary>
    Private Shared Function FindById(nodes As IEnumerable(Of SceneNode), id As Guid) As SceneNode
        For Each node In nodes
            If node.NodeId = id Then Return node
            Dim nested = FindById(node.Children, id)
            If nested IsNot Nothing Then Return nested
        Next
        Return Nothing
    End Function

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Protected Sub OnPropertyChanged(<CallerMemberName> Optional propertyName As String = Nothing)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub
    ' View Models to Scene Graph handover
    ''' <summary>
    ''' Assembles the current scene into a valid SDF by compiling the scene graph. This
    ''' delegates
    ''' to SceneCompiler.
    ''' </summary>
    ''' <returns>An ISdf representing the scene.</returns>
    Public Function BuildCombinedSdf() As ISdf
        ' Compiles a snapshot, so later edits cannot change the graph during compilation. The
        ' build cannot be cancelled.
        Return SceneCompiler.Compile(GetSnapshot(), CancellationToken.None)
    End Function
End Class
End Namespace
