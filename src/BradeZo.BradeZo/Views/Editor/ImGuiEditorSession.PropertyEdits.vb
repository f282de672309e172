' Turns editor UI requests into validated changes on the scene node selected in the view model,
' and builds the outline rows and parameter rows the UI shows. BeginEdit opens a gesture on the
' selected node and records the scene and node. Each setter then goes through CurrentNode, which
' throws unless that gesture is still current and the view model still shows the same scene and
' selection. CommitEdit or CancelEdit ends the gesture and clears what BeginEdit recorded. Most
' setters check their input before assigning anything, so a rejected value throws and leaves the
' node as it was.
Imports System.Numerics
Imports BradeZo.BradeZo.Core.Scene.SceneGraph
Imports BradeZo.BradeZo.Core.SDF.Evaluation
Imports BradeZo.BradeZo.Utils.IO
Imports BradeZo.BradeZo.ViewModels
Imports BradeZo.UiInterop

Namespace Views.Editor

    Partial Public NotInheritable Class ImGuiEditorSession
        Implements IEditorSession, IDisposable

        ''' <summary>
        ''' Labels for the six basic primitive kinds are fixed here, and every other kind takes its
        ''' labels from PrimitiveCatalog. ReadParameters and SetPrimitiveParameter both need the
        ''' label count to equal the length of the node's stored parameter array, so the two lists
        ''' must stay the same length.
        ''' </summary>
        Private Shared Function ParameterLabels(kind As SceneNode.PrimitiveType) As String()
            Select Case kind
                Case SceneNode.PrimitiveType.Sphere
                    Return {"Radius"}
                Case SceneNode.PrimitiveType.Box
                    Return {"Width / X", "Height / Y", "Depth / Z"}
                Case SceneNode.PrimitiveType.Cylinder
                    Return {"Radius", "Height"}
                Case SceneNode.PrimitiveType.Capsule
                    Return {"Radius", "Straight section length"}
                Case SceneNode.PrimitiveType.Cone
                    Return {"Radius", "Height"}
                Case SceneNode.PrimitiveType.Torus
                    Return {"Major radius", "Minor radius"}
                Case Else
                    Return PrimitiveCatalog.Labels(kind)
            End Select
        End Function

        ''' <summary>
        ''' Builds one editor row per stored primitive parameter, with the row index equal to the
        ''' array index. A null node, a node that is not a primitive, or a label count that differs
        ''' from the stored count all give no rows, so values are never shown under the wrong label.
        ''' </summary>
        Private Shared Function ReadParameters(node As SceneNode) As EditorParameter()
            If node Is Nothing OrElse node.Kind <> SceneNode.SceneNodeKind.Primitive Then Return Array.Empty(Of EditorParameter)()
            Dim labels = ParameterLabels(node.Primitive)
            If labels.Length <> node.PrimitiveParameters.Length Then Return Array.Empty(Of EditorParameter)()
            Dim rows = New List(Of EditorParameter)
            For i = 0 To labels.Length - 1
                ' Parameters the catalog marks as signed may go down to minus one million. All
                ' others have a floor of 0.0001, which keeps the UI from offering zero or negative
                ' sizes.
                Dim minimum = If(PrimitiveCatalog.IsSignedParameter(node.Primitive, i), -1000000F, 0.0001F)
                rows.Add(New EditorParameter(i, labels(i), node.PrimitiveParameters(i), minimum, 1000000F, 0.01F))
            Next
            ' The revolution angle is not in PrimitiveParameters, so it gets an extra row at index
            ' labels.Length. For example, a revolution kind with two labels gets rows 0 and 1 plus
            ' an angle row 2. SetPrimitiveParameter recognises that same index as the angle.
            If PrimitiveCatalog.IsRevolution(node.Primitive) Then rows.Add(New EditorParameter(labels.Length, "Revolution angle / degrees", node.RevolutionAngleDegrees, 0.001F, 360F, 1F))
            Return rows.ToArray()
        End Function

        ''' <summary>
        ''' States without their own text fall back to the enum member name, so a newly added state
        ''' still shows something readable.
        ''' </summary>
        Private Shared Function DocumentStateLabel(state As ProjectLifecycleState) As String
            Select Case state
                Case ProjectLifecycleState.Modified : Return "Unsaved changes"
                Case ProjectLifecycleState.Recovered : Return "Recovered - save to keep"
                Case ProjectLifecycleState.Clean : Return "Saved"
                Case ProjectLifecycleState.Untitled : Return "Untitled"
                Case Else : Return state.ToString()
            End Select
        End Function

        Public Sub SetPreviewDiagnostic(message As String)
            ' Nothing is stored as an empty string, so the stored diagnostic is never Nothing for
            ' its readers.
            EnsureOpen() : _previewDiagnostic = If(message Is Nothing, "", message)
        End Sub

        ''' <summary>
        ''' For the six basic kinds these arrays have the same lengths as the labels in
        ''' ParameterLabels: sphere 1, box 3, and cylinder, torus, capsule and cone 2 each.
        ''' ResetPrimitiveParameters refuses to reset when the default length differs from the
        ''' stored length.
        ''' </summary>
        Private Shared Function DefaultPrimitiveParameters(kind As SceneNode.PrimitiveType) As Single()
            Select Case kind
                Case SceneNode.PrimitiveType.Sphere
                    Return {2.0F}
                Case SceneNode.PrimitiveType.Box
                    Return {1.5F, 1.5F, 1.5F}
                Case SceneNode.PrimitiveType.Cylinder
                    Return {1.0F, 2.0F}
                Case SceneNode.PrimitiveType.Torus
                    Return {2.0F, 0.5F}
                Case SceneNode.PrimitiveType.Capsule
                    Return {1.0F, 2.0F}
                Case SceneNode.PrimitiveType.Cone
                    Return {1.0F, 2.0F}
                Case Else
                    Return PrimitiveCatalog.Defaults(kind)
            End Select
        End Function

        ''' <summary>
        ''' Walks from the node up through its ancestors and returns False at the first hidden one,
        ''' the node itself included. The loop ends when GetParent returns Nothing, and a Nothing
        ''' node counts as visible.
        ''' </summary>
        Private Shared Function EffectiveVisibility(scene As SceneViewModel, node As SceneNode) As Boolean
            While node IsNot Nothing
                If Not node.IsVisible Then Return False
                node = scene.GetParent(node)
            End While
            Return True
        End Function

        ''' <summary>
        ''' Builds the secondary outline text. A primitive shows its primitive type, a CSG node
        ''' shows "CSG / " and its operation, and any other node shows its kind. Under a parent that
        ''' is not a primitive, the first child is labelled Base. Later children show the parent's
        ''' CsgOperation when the parent is CSG, and otherwise the child's own BooleanOperation. For
        ''' example, the second child sphere of a CSG parent whose operation is X reads "Sphere /
        ''' X".
        ''' </summary>
        Private Shared Function NodeDetail(node As SceneNode, parent As SceneNode, siblingIndex As Integer) As String
            Dim detail = If(node.Kind = SceneNode.SceneNodeKind.Primitive, node.Primitive.ToString(),
                           If(node.Kind = SceneNode.SceneNodeKind.Csg, "CSG / " & node.CsgOperation.ToString(), node.Kind.ToString()))
            If parent IsNot Nothing Then
                Dim operation = If(parent.Kind = SceneNode.SceneNodeKind.Csg, parent.CsgOperation, node.BooleanOperation)
                detail &= If(siblingIndex = 0 AndAlso parent.Kind <> SceneNode.SceneNodeKind.Primitive, " / Base", " / " & operation.ToString())
            End If
            Return detail
        End Function

        ''' <summary>
        ''' Flattens a subtree into outline rows in pre-order: the node first, then each child's
        ''' rows in order. The filter keeps matching nodes, their whole subtrees, and the ancestors
        ''' needed to reach them. totalCount grows for every visited node, whatever the filter or
        ''' capacity. resultCount reports how many rows the subtree would produce with unlimited
        ''' capacity. capacity limits only how many rows are built, so counting goes on after the
        ''' budget runs out.
        ''' </summary>
        Private Shared Function Collect(node As SceneNode, parent As SceneNode, siblingIndex As Integer, depth As Integer,
                                       parentVisible As Boolean, ancestorMatches As Boolean, filter As String, capacity As Integer,
                                       ByRef totalCount As Integer, ByRef resultCount As Integer) As IReadOnlyList(Of EditorNode)
            totalCount += 1
            Dim displayName = If(String.IsNullOrWhiteSpace(node.Name), "Unnamed", node.Name)
            ' Detail text is needed either to test the filter or to fill a row. When capacity is
            ' zero and an ancestor already matched, neither applies, so NodeDetail is skipped.
            Dim detail As String = If(capacity > 0 OrElse Not ancestorMatches, NodeDetail(node, parent, siblingIndex), "")
            ' Once an ancestor matches, every descendant matches. Because String.Contains returns
            ' True for an empty filter, an empty filter keeps every node.
            Dim matches = ancestorMatches OrElse displayName.Contains(filter, StringComparison.OrdinalIgnoreCase) OrElse
                detail.Contains(filter, StringComparison.OrdinalIgnoreCase)
            Dim effectiveVisible = parentVisible AndAlso node.IsVisible
            ' The node's own row takes one slot of capacity. With a capacity of 1 there is no room
            ' for descendants, so no list is built and each child is given a capacity of 0.
            Dim descendants As List(Of EditorNode) =
                If(capacity > 1, New List(Of EditorNode)(), Nothing)
            Dim descendantCount = 0
            For index = 0 To node.Children.Count - 1
                Dim descendantResults = 0
                Dim childRows = Collect(node.Children(index), node, index, depth + 1, effectiveVisible, matches, filter,
                    If(descendants Is Nothing, 0, capacity - 1 - descendants.Count), totalCount, descendantResults)
                descendantCount += descendantResults
                descendants?.AddRange(childRows)
            Next
            ' A node that does not match and has no matching descendants is dropped along with its
            ' whole subtree, and reports zero results.
            If Not matches AndAlso descendantCount = 0 Then
                resultCount = 0
                Return Array.Empty(Of EditorNode)()
            End If
            resultCount = 1 + descendantCount
            ' A node beyond the row budget still adds to resultCount, so callers can report how
            ' many rows were left out.
            If capacity <= 0 Then Return Array.Empty(Of EditorNode)()
            ' The root has no parent, so it cannot be mutated, moved or renamed, and its ParentId
            ' is Guid.Empty. CanMoveToRoot needs a depth above 1 because nodes at depth 1 are
            ' already directly under the root.
            Dim rows = New List(Of EditorNode) From {
                New EditorNode(node.NodeId, displayName, node.Kind.ToString(), depth) With {
                    .ParentId = If(parent Is Nothing, Guid.Empty, parent.NodeId),
                    .HasChildren = node.Children.Count > 0, .IsVisible = node.IsVisible, .EffectiveVisible = effectiveVisible,
                    .CanMutate = parent IsNot Nothing, .CanMoveUp = parent IsNot Nothing AndAlso siblingIndex > 0,
                    .CanMoveDown = parent IsNot Nothing AndAlso siblingIndex < parent.Children.Count - 1,
                    .CanMoveToRoot = depth > 1, .CanRename = parent IsNot Nothing AndAlso SupportedKind(node),
                    .CanPasteInto = SupportedKind(node), .Detail = detail}}
            If descendants IsNot Nothing Then rows.AddRange(descendants)
            Return rows
        End Function

        ''' <summary>
        ''' Returns True when a gesture already covers the same scene and selection, so repeated
        ''' calls within one drag reuse that gesture. If the scene or selection has changed, the
        ''' stale gesture is cancelled and False is returned, and the caller must call again to
        ''' start a fresh one.
        ''' </summary>
        Public Function BeginEdit() As Boolean Implements IEditorSession.BeginEdit
            EnsureOpen()
            If _gesture.IsCurrent Then
                If Object.ReferenceEquals(_scene, _viewModel.Scene) AndAlso Object.ReferenceEquals(_node, _viewModel.Scene.SelectedNode) Then Return True
                CancelEdit() : Return False
            End If
            Dim scene = _viewModel.Scene, node = scene.SelectedNode
            ' Editing needs a selected node that is not the root and is of a kind SupportedKind
            ' accepts.
            If node Is Nothing OrElse scene.IsRoot(node) OrElse Not SupportedKind(node) Then Return False
            scene.GetWorldMatrix(node)
            ' Begin fails when another edit already holds the scene. The user then sees a status
            ' message rather than an exception.
            If Not _gesture.Begin(scene) Then _viewModel.StatusText = "Finish the active edit before using the UI preview" : Return False
            ' Recording the scene and node here is what lets CurrentNode detect a selection change
            ' later.
            _scene = scene : _node = node : _editBoneLength = node.BoneLength : Return True
        End Function

        Public Sub CommitEdit() Implements IEditorSession.CommitEdit
            Try
                ' The Finally block clears the recorded scene and node even when Commit throws, so
                ' later setter calls fail in CurrentNode instead of reaching the node.
                _gesture.Commit(Nothing)
            Finally
                _scene = Nothing
                _node = Nothing
            End Try
        End Sub

        Public Sub CancelEdit() Implements IEditorSession.CancelEdit
            Try
                ' As in CommitEdit, the recorded state is cleared even if Cancel throws.
                _gesture.Cancel(Nothing)
            Finally
                _scene = Nothing
                _node = Nothing
                ' The cancel puts copies of the nodes back under the same revision, so the cached
                ' pose would keep the detached ones.
                _pose = Nothing
            End Try
        End Sub

        ''' <summary>
        ''' Every setter reaches the node through this guard. It throws when the gesture has ended,
        ''' or when the view model's scene or selection is no longer the one BeginEdit recorded, so
        ''' an edit never lands on a node the gesture does not own.
        ''' </summary>
        Private Function CurrentNode() As SceneNode
            EnsureOpen()
            If Not _gesture.IsCurrent OrElse Not Object.ReferenceEquals(_scene, _viewModel.Scene) OrElse
               Not Object.ReferenceEquals(_node, _viewModel.Scene.SelectedNode) Then
                Throw New InvalidOperationException("The native editor gesture no longer owns this selection.")
            End If
            Return _node
        End Function

        ''' <summary>
        ''' Rejects NaN or infinity in any component, before the value can reach a transform.
        ''' </summary>
        Private Shared Sub Validate(value As Vector3)
            If Not Single.IsFinite(value.X) OrElse Not Single.IsFinite(value.Y) OrElse Not Single.IsFinite(value.Z) Then
                Throw New ArgumentOutOfRangeException(NameOf(value), "Values must be finite.")
            End If
        End Sub

        Public Sub SetPosition(value As Vector3) Implements IEditorSession.SetPosition
            ' Input is checked before CurrentNode, so a bad vector is reported as an argument
            ' error even when no gesture is open.
            Validate(value) : Dim node = CurrentNode()
            ' Like the shear and pivot setters, the change runs inside KeepChildren with this
            ' node.
            KeepChildren(node, Sub() Place(node, AnimationChannel.Position, value))
        End Sub

        Public Sub SetRotation(value As Vector3) Implements IEditorSession.SetRotation
            Validate(value) : Dim node = CurrentNode()
            KeepChildren(node, Sub() Place(node, AnimationChannel.Rotation, value))
        End Sub

        Public Sub SetScale(value As Vector3) Implements IEditorSession.SetScale
            Validate(value)
            ' Any component with a magnitude below 0.000001 is refused, and negative values are
            ' allowed. For example, (1, 0.0000005, 1) is refused while (-1, 1, 1) passes. This
            ' case sets a status message and returns instead of throwing.
            If Math.Abs(value.X) < 0.000001F OrElse Math.Abs(value.Y) < 0.000001F OrElse Math.Abs(value.Z) < 0.000001F Then
                _viewModel.StatusText = "Scale components must be nonzero" : Return
            End If
            Dim node = CurrentNode()
            KeepChildren(node, Sub() Place(node, AnimationChannel.Scale, value))
        End Sub

        Public Sub SetRadius(value As Single) Implements IEditorSession.SetRadius
            ' A sphere radius must be finite and in the range from just above 0 up to one million.
            If Not Single.IsFinite(value) OrElse value <= 0F OrElse value > 1000000F Then Throw New ArgumentOutOfRangeException(NameOf(value))
            Dim node = CurrentNode()
            If node.Primitive <> SceneNode.PrimitiveType.Sphere Then Throw New InvalidOperationException("Radius editing requires a sphere.")
            ' The parameter array is replaced with a new one-element array rather than changed in
            ' place.
            node.PrimitiveParameters = {value}
        End Sub

        Public Sub SetShear(value As Vector3) Implements IEditorSession.SetShear
            Validate(value) : Dim node = CurrentNode()
            ' A bone accepts only zero shear. Any other value throws before the transform is
            ' touched.
            If node.Kind = SceneNode.SceneNodeKind.Bone AndAlso value <> Vector3.Zero Then Throw New InvalidOperationException("A bone cannot be sheared.")
            KeepChildren(node, Sub() node.Transform.Shear = value)
        End Sub

        Public Sub SetPivot(value As Vector3) Implements IEditorSession.SetPivot
            Validate(value) : Dim node = CurrentNode()
            KeepChildren(node, Sub() node.Transform.Pivot = value)
        End Sub

        Public Sub SetPrimitiveParameter(index As Integer, value As Single) Implements IEditorSession.SetPrimitiveParameter
            ' The labels give both the valid index range and the index of the revolution angle
            ' row.
            Dim node = CurrentNode(), labels = ParameterLabels(node.Primitive)
            If node.Kind <> SceneNode.SceneNodeKind.Primitive OrElse
                labels.Length = 0 OrElse node.PrimitiveParameters.Length <> labels.Length Then
                Throw New InvalidOperationException("This selection has no supported primitive dimensions.")
            End If
            ' Index labels.Length on a revolution primitive addresses RevolutionAngleDegrees,
            ' which must be in the range from just above 0 up to 360.
            If PrimitiveCatalog.IsRevolution(node.Primitive) AndAlso index = labels.Length Then
                If Not Single.IsFinite(value) OrElse value <= 0.0F OrElse value > 360.0F Then
                    Throw New ArgumentOutOfRangeException(NameOf(value), "Revolution angle must be greater than 0 and at most 360 degrees.")
                End If
                node.RevolutionAngleDegrees = value
                Return
            End If
            If index < 0 OrElse index >= labels.Length Then Throw New ArgumentOutOfRangeException(NameOf(index))
            If Not Single.IsFinite(value) OrElse Math.Abs(value) > 1000000F Then
                Throw New ArgumentOutOfRangeException(NameOf(value), "Values must be finite and within one million scene units.")
            End If
            ' The edit goes into a copy, so the stored parameters stay as they were unless the
            ' whole new set passes validation, and a new array is then assigned.
            Dim parameters = CType(node.PrimitiveParameters.Clone(), Single())
            parameters(index) = value
            ' Kinds from RoundBox onward in enum order use the catalog's per-kind validation,
            ' which may allow signed values. Earlier kinds need every dimension to be positive and
            ' at most one million. For example, setting a box's index 1 to -2 passes the magnitude
            ' check above, fails here, and the box keeps its old size.
            If node.Primitive >= SceneNode.PrimitiveType.RoundBox Then
                Dim validationError = PrimitiveCatalog.ValidationError(node.Primitive, parameters)
                If validationError IsNot Nothing Then Throw New ArgumentOutOfRangeException(NameOf(value), validationError)
            ElseIf parameters.Any(Function(dimension) Not Single.IsFinite(dimension) OrElse dimension <= 0.0F OrElse dimension > 1000000.0F) Then
                Throw New ArgumentOutOfRangeException(NameOf(value), "Dimensions must be positive and at most one million scene units.")
            End If
            node.PrimitiveParameters = parameters
        End Sub

        Public Sub ResetPrimitiveParameters() Implements IEditorSession.ResetPrimitiveParameters
            ' The defaults must have the same length as the stored parameters, for the same reason
            ' ParameterLabels must.
            Dim node = CurrentNode(), defaults = DefaultPrimitiveParameters(node.Primitive)
            If node.Kind <> SceneNode.SceneNodeKind.Primitive OrElse defaults.Length = 0 OrElse
                node.PrimitiveParameters.Length <> defaults.Length Then
                Throw New InvalidOperationException("This selection has no supported primitive defaults.")
            End If
            ' Nothing is written when the parameters already equal the defaults and any revolution
            ' angle is already 360. Otherwise the defaults are assigned and the angle is reset to
            ' 360.
            If Not node.PrimitiveParameters.SequenceEqual(defaults) OrElse
                (PrimitiveCatalog.IsRevolution(node.Primitive) AndAlso node.RevolutionAngleDegrees <> 360.0F) Then
                node.PrimitiveParameters = defaults
                If PrimitiveCatalog.IsRevolution(node.Primitive) Then node.RevolutionAngleDegrees = 360.0F
            End If
        End Sub

        ''' <summary>
        ''' Rejects values outside 0 to 255, and then any value that is not a defined member of
        ''' BooleanMode.
        ''' </summary>
        Private Shared Function BooleanOperation(value As Integer) As SceneNode.BooleanMode
            If value < 0 OrElse value > Byte.MaxValue Then Throw New ArgumentOutOfRangeException(NameOf(value))
            Dim mode = CType(value, SceneNode.BooleanMode)
            If Not [Enum].IsDefined(GetType(SceneNode.BooleanMode), mode) Then Throw New ArgumentOutOfRangeException(NameOf(value))
            Return mode
        End Function

        ''' <summary>
        ''' Zero is allowed, unlike onion spacing, so a blend, softness or offset can be switched
        ''' off.
        ''' </summary>
        Private Shared Sub ValidateRadius(value As Single)
            If Not Single.IsFinite(value) OrElse value < 0F OrElse value > 1000000F Then
                Throw New ArgumentOutOfRangeException(NameOf(value), "Radius must be finite, nonnegative and at most one million scene units.")
            End If
        End Sub

        ''' <summary>
        ''' Throws when CanCompose rejects the node in the gesture's scene, which keeps these
        ''' settings off nodes whose composition is not theirs to control.
        ''' </summary>
        Private Function CompositionNode() As SceneNode
            Dim node = CurrentNode()
            If Not CanCompose(_scene, node) Then Throw New InvalidOperationException("This operand's parent controls composition or this is the first operand.")
            Return node
        End Function

        Private Function CsgNode() As SceneNode
            Dim node = CurrentNode()
            If node.Kind <> SceneNode.SceneNodeKind.Csg Then Throw New InvalidOperationException("Operand settings require a CSG node.")
            Return node
        End Function

        ''' <summary>
        ''' Sets how this node combines with its siblings, the same value NodeDetail shows when the
        ''' parent is not CSG. SymmetricDifference forces the smoothing radius to 0. A detail
        ''' operation whose radius is still 0 gets a starting radius of 0.1.
        ''' </summary>
        Public Sub SetParentOperation(operation As Integer) Implements IEditorSession.SetParentOperation
            Dim node = CompositionNode()
            node.BooleanOperation = BooleanOperation(operation)
            If node.BooleanOperation = SceneNode.BooleanMode.SymmetricDifference Then node.SmoothingRadius = 0F
            If FieldMath.IsDetail(node.BooleanOperation) AndAlso node.SmoothingRadius = 0F Then node.SmoothingRadius = 0.1F
        End Sub

        Public Sub SetParentBlendRadius(value As Single) Implements IEditorSession.SetParentBlendRadius
            ValidateRadius(value) : CompositionNode().SmoothingRadius = value
        End Sub

        ''' <summary>
        ''' Does the same as SetParentOperation, but for the CSG node's own operation and its CSG
        ''' blend radius fields.
        ''' </summary>
        Public Sub SetOperandOperation(operation As Integer) Implements IEditorSession.SetOperandOperation
            Dim node = CsgNode()
            node.CsgOperation = BooleanOperation(operation)
            If node.CsgOperation = SceneNode.BooleanMode.SymmetricDifference Then node.CsgBlendRadius = 0F
            If FieldMath.IsDetail(node.CsgOperation) AndAlso node.CsgBlendRadius = 0F Then node.CsgBlendRadius = 0.1F
        End Sub

        Public Sub SetOperandBlendRadius(value As Single) Implements IEditorSession.SetOperandBlendRadius
            ValidateRadius(value) : CsgNode().CsgBlendRadius = value
        End Sub

        ''' <summary>
        ''' Checks that the value fits the 0 to 255 range before converting it to a byte and testing
        ''' that it is a defined shape. MaterialBlend below follows the same pattern.
        ''' </summary>
        Private Shared Function BlendShape(value As Integer) As SceneNode.BlendShape
            If value < 0 OrElse value > Byte.MaxValue OrElse Not [Enum].IsDefined(GetType(SceneNode.BlendShape), CByte(value)) Then
                Throw New ArgumentOutOfRangeException(NameOf(value))
            End If
            Return CType(CByte(value), SceneNode.BlendShape)
        End Function

        ''' <summary>
        ''' Accepts whole numbers from 1 up to SceneNode.MaxBlendSteps.
        ''' </summary>
        Private Shared Function BlendSteps(value As Integer) As Integer
            If value < 1 OrElse value > SceneNode.MaxBlendSteps Then Throw New ArgumentOutOfRangeException(NameOf(value), "Blend steps must be between 1 and 16.")
            Return value
        End Function

        Private Shared Function MaterialBlend(value As Integer) As SceneNode.MaterialBlend
            If value < 0 OrElse value > Byte.MaxValue OrElse
                Not [Enum].IsDefined(GetType(SceneNode.MaterialBlend), CByte(value)) Then
                Throw New ArgumentOutOfRangeException(NameOf(value))
            End If
            Return CType(CByte(value), SceneNode.MaterialBlend)
        End Function

        ''' <summary>
        ''' The width is checked before the node is fetched, and the mode is converted before any
        ''' field is assigned, so an invalid mode leaves both the mode and the width unchanged.
        ''' </summary>
        Public Sub SetParentMaterialBlend(mode As Integer, width As Single) Implements IEditorSession.SetParentMaterialBlend
            ValidateRadius(width)
            Dim node = CompositionNode()
            node.SmoothingMaterialBlend = MaterialBlend(mode)
            node.SmoothingMaterialWidth = width
        End Sub

        Public Sub SetOperandMaterialBlend(mode As Integer, width As Single) Implements IEditorSession.SetOperandMaterialBlend
            ValidateRadius(width)
            Dim node = CsgNode()
            node.CsgMaterialBlend = MaterialBlend(mode)
            node.CsgMaterialWidth = width
        End Sub

        Public Sub SetParentBlendShape(shape As Integer) Implements IEditorSession.SetParentBlendShape
            CompositionNode().SmoothingShape = BlendShape(shape)
        End Sub

        Public Sub SetParentBlendSteps(value As Integer) Implements IEditorSession.SetParentBlendSteps
            CompositionNode().SmoothingSteps = BlendSteps(value)
        End Sub

        Public Sub SetOperandBlendShape(shape As Integer) Implements IEditorSession.SetOperandBlendShape
            CsgNode().CsgBlendShape = BlendShape(shape)
        End Sub

        Public Sub SetOperandBlendSteps(value As Integer) Implements IEditorSession.SetOperandBlendSteps
            CsgNode().CsgBlendSteps = BlendSteps(value)
        End Sub

        Public Sub SetParentEdgeSoftness(value As Single) Implements IEditorSession.SetParentEdgeSoftness
            ValidateRadius(value) : CompositionNode().EdgeSoftness = value
        End Sub

        Public Sub SetOperandEdgeSoftness(value As Single) Implements IEditorSession.SetOperandEdgeSoftness
            ValidateRadius(value) : CsgNode().CsgEdgeSoftness = value
        End Sub

        ''' <summary>
        ''' A zero offset is allowed. The node must be a kind that SupportedKind accepts.
        ''' </summary>
        Public Sub SetSurfaceOffset(value As Single) Implements IEditorSession.SetSurfaceOffset
            ValidateRadius(value) : Dim node = CurrentNode()
            If Not SupportedKind(node) Then Throw New InvalidOperationException("Surface offset requires a primitive or group.")
            node.SelfSmoothRadius = value
        End Sub

        ''' <summary>
        ''' The mode is checked against the 0 to 255 range and then against the defined members of
        ''' SelfFieldMode. Choosing Onion while the surface radius is 0 sets the radius to 0.1 so
        ''' the mode has a starting thickness.
        ''' </summary>
        Public Sub SetSurfaceMode(value As Integer) Implements IEditorSession.SetSurfaceMode
            Dim node = CurrentNode()
            If Not SupportedKind(node) Then Throw New InvalidOperationException("Surface mode requires a primitive or group.")
            If value < 0 OrElse value > Byte.MaxValue Then Throw New ArgumentOutOfRangeException(NameOf(value))
            Dim mode = CType(CByte(value), SceneNode.SelfFieldMode)
            If Not [Enum].IsDefined(GetType(SceneNode.SelfFieldMode), mode) Then Throw New ArgumentOutOfRangeException(NameOf(value))
            node.SelfFieldModeValue = mode
            If mode = SceneNode.SelfFieldMode.Onion AndAlso node.SelfSmoothRadius = 0F Then node.SelfSmoothRadius = 0.1F
        End Sub

        Public Sub SetOnionLayerCount(value As Integer) Implements IEditorSession.SetOnionLayerCount
            ' The layer count is checked before CurrentNode, so a value outside 1 to 32 is
            ' reported even without a gesture.
            If value < 1 OrElse value > 32 Then Throw New ArgumentOutOfRangeException(NameOf(value), "Onion layers must be between 1 and 32.")
            Dim node = CurrentNode()
            If Not SupportedKind(node) Then Throw New InvalidOperationException("Onion layers require a primitive or group.")
            node.OnionLayerCount = value
        End Sub

        Public Sub SetOnionLayerSpacing(value As Single) Implements IEditorSession.SetOnionLayerSpacing
            ' Unlike the radius values, spacing must be strictly positive, with an upper limit of
            ' one million.
            If Not Single.IsFinite(value) OrElse value <= 0F OrElse value > 1000000F Then Throw New ArgumentOutOfRangeException(NameOf(value), "Onion spacing must be finite and positive.")
            Dim node = CurrentNode()
            If Not SupportedKind(node) Then Throw New InvalidOperationException("Onion spacing requires a primitive or group.")
            node.OnionLayerSpacing = value
        End Sub

        Public Sub SetElongation(value As Vector3) Implements IEditorSession.SetElongation
            Validate(value)
            ' Each component must be in the range 0 to one million, so elongation can only stretch
            ' a shape, never shrink it.
            If value.X < 0F OrElse value.Y < 0F OrElse value.Z < 0F OrElse value.X > 1000000F OrElse value.Y > 1000000F OrElse value.Z > 1000000F Then
                Throw New ArgumentOutOfRangeException(NameOf(value), "Elongation must be nonnegative and at most one million units.")
            End If
            Dim node = CurrentNode()
            ' Only primitives whose kind PrimitiveCatalog marks as supporting exact elongation
            ' accept a value.
            If node.Kind <> SceneNode.SceneNodeKind.Primitive OrElse Not PrimitiveCatalog.SupportsExactElongation(node.Primitive) Then
                Throw New InvalidOperationException("Exact elongation is unavailable for this asymmetric primitive.")
            End If
            node.Elongation = value
        End Sub

        Public Sub SetDeformation(values As Single()) Implements IEditorSession.SetDeformation
            Dim deformation As PrimitiveDeformation
            Dim validationError As String
            ' An ArgumentException from FromArray is rethrown as ArgumentOutOfRangeException
            ' naming values, so callers handle a single exception type.
            Try
                deformation = PrimitiveDeformation.FromArray(values)
            Catch ex As ArgumentException
                Throw New ArgumentOutOfRangeException(NameOf(values), ex.Message)
            End Try
            validationError = deformation.ValidationError()
            ' An empty or null array is refused with a "required" message when the deformation
            ' itself reported no validation error.
            If values Is Nothing OrElse values.Length = 0 OrElse validationError IsNot Nothing Then
                Throw New ArgumentOutOfRangeException(NameOf(values), If(validationError, "Deformation values are required."))
            End If
            Dim node = CurrentNode()
            If Not SupportedKind(node) Then Throw New InvalidOperationException("Deformation requires a primitive or group.")
            node.Deformation = deformation
        End Sub

        ''' <summary>
        ''' Converts the editor's material and checks it. Mapping is tested against 0 to 255 before
        ''' the byte cast, so CByte cannot overflow. The built SurfaceMaterial's own ValidationError
        ''' then decides whether it is accepted.
        ''' </summary>
        Private Shared Function ToMaterial(material As EditorMaterial) As SurfaceMaterial
            If material Is Nothing Then Throw New ArgumentNullException(NameOf(material))
            If material.Mapping < 0 OrElse material.Mapping > Byte.MaxValue Then Throw New ArgumentOutOfRangeException(NameOf(material), "Unknown texture mapping.")
            Dim result = New SurfaceMaterial(material.Color, material.Metallic, material.Roughness, material.Emission,
                                             CType(CByte(material.Mapping), TextureMapping), material.Tiling, material.NormalStrength,
                                             material.Maps, material.Transmission, material.RefractiveIndex,
                                             material.HeightAmount, material.HeightMid, material.UvScale, material.UvOffset,
                                             material.UvRotation)
            Dim validationError = result.ValidationError()
            If validationError IsNot Nothing Then Throw New ArgumentOutOfRangeException(NameOf(material), validationError)
            Return result
        End Function

        Public Sub SetMaterial(material As EditorMaterial) Implements IEditorSession.SetMaterial
            ' The material is converted and checked before CurrentNode, so invalid material data
            ' throws even without a gesture. Only primitive nodes accept a material.
            Dim value = ToMaterial(material), node = CurrentNode()
            If node.Kind <> SceneNode.SceneNodeKind.Primitive Then Throw New InvalidOperationException("A material belongs to a primitive.")
            node.Material = value
        End Sub

    End Class

End Namespace
