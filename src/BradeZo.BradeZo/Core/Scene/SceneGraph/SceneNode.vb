' Holds one node of an editable scene tree: its kind, SDF primitive and CSG blend settings,
' animation timeline, bone, skin, mesh, camera and material data, and the child nodes below it.
' Most settable properties check their input, return early when the value is unchanged, and
' otherwise raise PropertyChanged, so a bound editor refreshes only on real changes. Position,
' rotation and scale appear as per-axis properties. These write through to a TransformComponent,
' and the transform's own change events are relayed under the per-axis names. DeepClone copies a
' whole subtree through CloneTree and, unless identities are kept, remaps id references that point
' inside the copied subtree. IDataErrorInfo.Item adds per-property messages for values that some
' setters store without complaint.
Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports System.Runtime.CompilerServices
Imports BradeZo.BradeZo.Utils.Math
Imports BradeZo.Utils.Attributes

Namespace Core.Scene.SceneGraph

    Public Class SceneNode
        Implements INotifyPropertyChanged, IDataErrorInfo

        ''' <summary>Explicit scene behavior; names never determine geometry.</summary>
        Public Enum SceneNodeKind As Byte
            ''' <summary>
            ''' Byte-backed, so every kind fits in 0 to 255. Setting Primitive to any type other
            ''' than Unknown switches a node to Primitive automatically.
            ''' </summary>
            Group = 0
            Primitive = 1
            Csg = 2
            Modifier = 3
            Instance = 4
            Camera = 5
            Light = 6
            Bone = 7
            Mesh = 8
        End Enum

        ''' <summary>
        ''' The same values serve two places: CsgOperation (between a CSG node's operands) and
        ''' BooleanOperation (this node against the scene). BooleanModeDisplay gives friendly text
        ''' for the first five values and falls back to the member name for the rest.
        ''' </summary>
        Public Enum BooleanMode
            Union = 0
            Subtract = 1
            Intersect = 2
            SymmetricDifference = 3
            PanelCutter = 4
            Paint = 5
            Relief = 6
            Engrave = 7
            Mask = 8
            Displace = 9
            Indent = 10
        End Enum

        ''' <summary>
        ''' Used by both SmoothingMaterialBlend and CsgMaterialBlend, and both start at Smooth.
        ''' </summary>
        Public Enum MaterialBlend As Byte
            Hard = 0
            Smooth = 1
            Noise = 2
        End Enum

        Public Enum PrimitiveType As Byte
            ''' <summary>
            ''' Numbering is explicit and has gaps (4, 24, 25, 28 and 29 are unassigned), so a
            ''' member is identified by its value, not its position. Unknown is the only value that
            ''' leaves Kind untouched when assigned through Primitive.
            ''' </summary>
            Unknown = 0
            Sphere = 1
            Box = 2
            Cylinder = 3
            Torus = 5
            Capsule = 6
            Cone = 7
            RoundBox = 8
            BoxFrame = 9
            CappedTorus = 10
            Link = 11
            HexPrism = 12
            Octahedron = 13
            Pyramid = 14
            RoundedCylinder = 15
            CappedCone = 16
            RoundCone = 17
            CutSphere = 18
            CutHollowSphere = 19
            SolidAngle = 20
            EllipsoidBound = 21
            TriPrismBound = 22
            HollowCylinder = 23
            DeathStar = 26
            Rhombus = 27
            ExtrudedCircle = 30
            RevolvedCircle = 31
            ExtrudedBox = 32
            RevolvedBox = 33
            ExtrudedRoundBox = 34
            RevolvedRoundBox = 35
            ExtrudedTriangle = 36
            RevolvedTriangle = 37
            ExtrudedHexagon = 38
            RevolvedHexagon = 39
            ExtrudedTrapezoid = 40
            RevolvedTrapezoid = 41
            ExtrudedChamferBox = 42
            RevolvedChamferBox = 43
            ExtrudedIsoscelesTriangle = 44
            RevolvedIsoscelesTriangle = 45
            ExtrudedPentagon = 46
            RevolvedPentagon = 47
            ExtrudedOctagon = 48
            RevolvedOctagon = 49
            ExtrudedPie = 50
            RevolvedPie = 51
            ExtrudedCutDisk = 52
            RevolvedCutDisk = 53
            ExtrudedArc = 54
            RevolvedArc = 55
            ExtrudedRoundedX = 56
            RevolvedRoundedX = 57
            ExtrudedHeart = 58
            RevolvedHeart = 59
            ExtrudedRhombus = 60
            RevolvedRhombus = 61
            ExtrudedHexagram = 62
            RevolvedHexagram = 63
            ExtrudedVesica = 64
            RevolvedVesica = 65
            ExtrudedMoon = 66
            RevolvedMoon = 67
            ExtrudedParallelogram = 68
            RevolvedParallelogram = 69
            ExtrudedUnevenCapsule = 70
            RevolvedUnevenCapsule = 71
            ExtrudedPentagram = 72
            RevolvedPentagram = 73
            ExtrudedTunnel = 74
            RevolvedTunnel = 75
            ExtrudedCustom = 76
            RevolvedCustom = 77
            SweptCustom = 78
            ExtrudedText = 79
        End Enum

        ''' <summary>Profile for blends.</summary>
        Public Enum BlendShape As Byte
            ''' <summary>
            ''' Used by both SmoothingShape and CsgBlendShape. The step counts that go with stairs
            ''' and columns are held to 1 through MaxBlendSteps by their setters.
            ''' </summary>
            Smooth = 0
            Round = 1
            Chamfer = 2
            Stairs = 3
            Columns = 4
            Bead = 5
        End Enum

        ''' <summary>
        ''' Whether the surface is rounded or turned into shells of constant thickness.
        ''' </summary>
        Public Enum SelfFieldMode As Byte
            ''' <summary>
            ''' Only these two values pass the Item check for SelfFieldModeValue. Any other byte
            ''' cast into the enum is reported as an invalid surface mode, although the setter
            ''' stores it.
            ''' </summary>
            Round = 0
            Onion = 1
        End Enum

        ''' <summary>
        ''' Given a fresh Guid by the constructor and replaced only through SetNodeIdForClone.
        ''' DeepClone builds its old-to-new id map from this value.
        ''' </summary>
        Private _nodeId As Guid
        ''' <summary>
        ''' A new node starts as a Group whose operands combine by Union. These CSG fields apply
        ''' between the node's own ordered children, apart from _booleanMode, which combines the
        ''' node with the rest of the scene.
        ''' </summary>
        Private _kind As SceneNodeKind = SceneNodeKind.Group
        Private _csgOperation As BooleanMode = BooleanMode.Union
        Private _csgBlendRadius As Single
        Private _csgBlendShape As BlendShape = BlendShape.Smooth
        Private _csgEdgeSoftness As Single
        ''' <summary>
        ''' Initialised from DefaultBlendSteps (4), which is declared further down. The setter keeps
        ''' the value between 1 and MaxBlendSteps.
        ''' </summary>
        Private _csgBlendSteps As Integer = DefaultBlendSteps

        ''' <summary>Display name of the node.</summary>
        Private _name As String

        ''' <summary>If False, the node is not rendered in the viewport.</summary>
        Private _isVisible As Boolean

        ' Primitive

        ''' <summary>Primitive type of the SDF.</summary>
        Private _primitive As PrimitiveType = PrimitiveType.Unknown
        ''' <summary>Primitive parameters (for example size, radius)</summary>
        Private _primitiveParameters As Single() = Array.Empty(Of Single)()

        ''' <summary>Sets the primitive combining operation (Add / Subtract / Intersect).</summary>
        Private _booleanMode As BooleanMode = BooleanMode.Union

        ''' <summary>How this node's material grades into the scene where it is combined.</summary>
        Private _smoothingMaterialBlend As MaterialBlend = MaterialBlend.Smooth
        ''' <summary>
        ''' Starts at zero. The setter rejects negatives and non-finite values. The property's
        ''' description treats zero as falling back to the blend radius.
        ''' </summary>
        Private _smoothingMaterialWidth As Single
        ''' <summary>
        ''' How the materials of this CSG node's operands grade: how final material
        ''' is blended where two operands meet inside this node.
        ''' </summary>
        Private _csgMaterialBlend As MaterialBlend = MaterialBlend.Smooth
        ''' <summary>
        ''' Same rules as _smoothingMaterialWidth, but for the blend between this CSG node's
        ''' operands. It starts at zero and must stay finite and non-negative.
        ''' </summary>
        Private _csgMaterialWidth As Single

        ''' <summary>
        ''' DefaultBlendSteps is the starting value of both blend step counts. MaxBlendSteps (16) is
        ''' the upper bound checked by CsgBlendSteps, SmoothingSteps and also IkChain.
        ''' </summary>
        Public Const DefaultBlendSteps As Integer = 4
        Public Const MaxBlendSteps As Integer = 16
        Private _smoothingShape As BlendShape = BlendShape.Smooth
        Private _smoothingSteps As Integer = DefaultBlendSteps
        Private _edgeSoftness As Single
        ''' <summary>
        ''' The setters of _smoothingRadius and _selfSmoothRadius clamp negative input to zero.
        ''' _revolutionAngleDegrees starts at a full 360-degree sweep.
        ''' </summary>
        Private _smoothingRadius As Single = 0.0F
        Private _selfSmoothRadius As Single = 0.0F
        Private _revolutionAngleDegrees As Single = 360.0F
        Private _selfFieldMode As SelfFieldMode = SelfFieldMode.Round
        ''' <summary>
        ''' The defaults give one shell with 0.3 spacing. The setters store any value, and the
        ''' limits of 1 to 32 layers and positive, finite spacing are only reported through Item.
        ''' </summary>
        Private _onionLayerCount As Integer = 1
        Private _onionLayerSpacing As Single = 0.3F
        ''' <summary>
        ''' Zero elongation leaves the primitive unextended. The setter stores any vector, and Item
        ''' reports negative or non-finite components.
        ''' </summary>
        Private _elongation As System.Numerics.Vector3 = System.Numerics.Vector3.Zero

        ' Animation channel, cloned by DeepClone like any other property.
        Private _animation As NodeAnimation = NodeAnimation.Empty

        ' Timeline length, frame rate and looping.
        Public Const DefaultTimelineLength As Single = 5.0F
        ''' <summary>
        ''' The defaults give a 5-second timeline at 24 frames per second, which is 120 frames. It
        ''' loops, because _timelineLoop starts True.
        ''' </summary>
        Public Const DefaultTimelineFps As Integer = 24
        Private _timelineLength As Single = DefaultTimelineLength
        Private _timelineFps As Integer = DefaultTimelineFps
        Private _timelineLoop As Boolean = True

        ' ================================================================
        ' Bone: a rig bone's reach and IK link.
        ' ================================================================

        Private _boneLength As Single = 1.0F
        ''' <summary>
        ''' DeepClone rewrites this id when the target lies inside the cloned subtree. Guid.Empty is
        ''' never a node id, so it passes through the rewrite unchanged.
        ''' </summary>
        Private _ikTarget As Guid ' Target the IK bone reaches for, Guid.Empty for none
        ''' <summary>
        ''' Starts at two bones, the bone itself and its parent. The setter accepts 1 through
        ''' MaxBlendSteps.
        ''' </summary>
        Private _ikChain As Integer = 2 ' Bones reaching for the target
        ''' <summary>
        ''' Never Nothing after construction, because the Rig setter turns Nothing into NodeRig.None
        ''' before storing it.
        ''' </summary>
        Private _rig As NodeRig = NodeRig.None

        ' Camera: the camera's dolly.
        Private _dolly As CameraDolly
        ''' <summary>
        ''' Nothing until ObjectValues is first set. The property stores a copy and hands out
        ''' copies, so no caller holds this array.
        ''' </summary>
        Private _objectValues As Single() ' Values of an object node, checked against its kind.

        ''' <summary>
        ''' The root bone a mesh is skinned over; Guid.Empty until skinned.
        ''' </summary>
        Private _skinRoot As System.Guid
        ''' <summary>How many bones below the root bend the skin; 0 for all of them.</summary>
        Private _skinDepth As Integer
        ''' <summary>How quickly a bone's grip on the surface falls off: low values bend joints over a long stretch, high values crease them.</summary>
        Private _skinSharpness As Single = 4.0F

        ' ================================================================
        ' Mesh: a model the scene carries as a triangle mesh.
        ' ================================================================

        ' A model path is capped at 1024 characters and one line.

        ''' <summary>Mesh (triangle) file.</summary>
        Private _meshSource As String = ""
        ''' <summary>Mesh joints.</summary>
        Private _meshJoints As Guid() = Array.Empty(Of Guid)()
        ' Clip and Strip array.
        Private _meshClips As AnimationClip() = Array.Empty(Of AnimationClip)
        ''' <summary>
        ''' Like the other mesh arrays, these start empty instead of Nothing. This lets the setters
        ''' run SequenceEqual or Zip against the stored array without a null check.
        ''' </summary>
        Private _meshStrips As ClipStrip() = Array.Empty(Of ClipStrip)
        ''' <summary>
        ''' Zero by default. The setter keeps it finite and between 0 and 180 degrees.
        ''' </summary>
        Private _meshSmoothAngle As Single
        ''' <summary>
        ''' Entries may be Nothing, since the MeshMaterials setter only validates entries that are
        ''' present.
        ''' </summary>
        Private _meshMaterials As SurfaceMaterial() = Array.Empty(Of SurfaceMaterial)()

        ' ================================================================
        ' Material: the surface material this node is finished with.
        ' ================================================================

        Private _material As SurfaceMaterial = SurfaceMaterial.Default

        ' ================================================================
        ' Extruder: the printer's extruder that prints the shape, counted from zero.
        ' ================================================================

        Public Const MaxExtruder As Integer = 7
        ''' <summary>
        ''' Zero-based index from 0 through MaxExtruder (7), so eight extruders can be addressed.
        ''' </summary>
        Private _extruder As Integer

        ''' <summary>Defines how the primitive surface is geometrically deformed.</summary>
        Private _deformation As PrimitiveDeformation = PrimitiveDeformation.None

        ''' <summary>Spatial transform (position/rotation/scale/pivot) of the node.</summary>
        Private _transform As TransformComponent

        ''' <summary>
        ''' Replacing the transform moves the change subscription from the old instance to the new
        ''' one, so later edits to a detached transform no longer raise this node's events. Nothing
        ''' is accepted here, but every per-axis property reads through Transform and needs it set.
        ''' </summary>
        <Browsable(False)>
        Public Property Transform As TransformComponent
            Get
                Return _transform
            End Get
            Set(value As TransformComponent)
                ' The old handler must be removed before the field is overwritten, because
                ' afterwards there is no reference left to unsubscribe from.
                If _transform IsNot Nothing Then
                    RemoveHandler _transform.PropertyChanged, AddressOf OnTransformPropertyChanged
                End If

                _transform = value
                If _transform IsNot Nothing Then
                    AddHandler _transform.PropertyChanged, AddressOf OnTransformPropertyChanged
                End If

                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Transform)))
            End Set
        End Property

        ''' <summary>
        ''' Relays a transform change as changes of this node's per-axis properties, so a grid bound
        ''' to PositionX and the like refreshes when the transform is edited directly. Names other
        ''' than Position, RotationEulerDegrees and Scale, such as Pivot or Shear, have no per-axis
        ''' property here and only produce the Transform notification.
        ''' </summary>
        Private Sub OnTransformPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
            Select Case e.PropertyName
                Case NameOf(Transform.Position)
                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(PositionX)))
                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(PositionY)))
                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(PositionZ)))
                Case NameOf(Transform.RotationEulerDegrees)
                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(RotationX)))
                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(RotationY)))
                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(RotationZ)))
                Case NameOf(Transform.Scale)
                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(ScaleX)))
                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(ScaleY)))
                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(ScaleZ)))
            End Select
            ' Raised for every transform change, after any per-axis names, so listeners that watch
            ' only Transform still see every edit.
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Transform)))
        End Sub

        ' Position
        <Category("Transform")>
        <DisplayName("Position X")>
        <Description("X position of the node.")>
        <Range(-10000.0, 10000.0)>
        Public Property PositionX As Single
            Get
                ' Reads through Transform on every call, with no cached copy of the position.
                Return Transform.Position.X
            End Get
            Set(value As Single)
                ' The early return skips both the write and the event when the axis already holds
                ' the value. The comparison is exact floating-point equality, so setting 2 when X
                ' is 2 does nothing.
                If Transform.Position.X = value Then Return
                ' The vector is read into a local, one component is changed, and the whole vector
                ' is assigned back. The transform therefore sees a single Position assignment,
                ' which reaches OnTransformPropertyChanged whenever the transform reports it.
                Dim p = Transform.Position : p.X = value : Transform.Position = p
                ' Raised here as well as through the relay, so the event fires even if the
                ' transform reports nothing. When the transform does report, one edit can deliver
                ' PositionX more than once.
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(PositionX)))
            End Set
        End Property

        <Category("Transform")>
        <DisplayName("Position Y")>
        <Description("Y position of the node.")>
        <Range(-10000.0, 10000.0)>
        Public Property PositionY As Single
            Get
                Return Transform.Position.Y
            End Get
            Set(value As Single)
                ' Same pattern as PositionX, applied to the Y component and raising PositionY.
                If Transform.Position.Y = value Then Return
                Dim p = Transform.Position : p.Y = value : Transform.Position = p
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(PositionY)))
            End Set
        End Property

        <Category("Transform")>
        <DisplayName("Position Z")>
        <Description("Z position of the node.")>
        <Range(-10000.0, 10000.0)>
        Public Property PositionZ As Single
            Get
                Return Transform.Position.Z
            End Get
            Set(value As Single)
                ' Same pattern for Z. Only the Z component changes, and X and Y are written back
                ' as they were.
                If Transform.Position.Z = value Then Return
                Dim p = Transform.Position : p.Z = value : Transform.Position = p
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(PositionZ)))
            End Set
        End Property

        '  Rotation 
        <Category("Transform")>
        <DisplayName("Rotation X")>
        <Description("Rotation around X axis in degrees.")>
        <Range(-180.0, 180.0)>
        Public Property RotationX As Single
            Get
                Return Transform.RotationEulerDegrees.X
            End Get
            Set(value As Single)
                ' The Range attribute advertises -180 to 180, but this setter stores any value
                ' into RotationEulerDegrees unchanged, for example 270.
                If Transform.RotationEulerDegrees.X = value Then Return
                ' Same read, modify and assign-back pattern as the position axes, applied to
                ' RotationEulerDegrees.
                Dim r = Transform.RotationEulerDegrees : r.X = value : Transform.RotationEulerDegrees = r
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(RotationX)))
            End Set
        End Property

        <Category("Transform")>
        <DisplayName("Rotation Y")>
        <Description("Rotation around Y axis in degrees.")>
        <Range(-180.0, 180.0)>
        Public Property RotationY As Single
            Get
                Return Transform.RotationEulerDegrees.Y
            End Get
            Set(value As Single)
                If Transform.RotationEulerDegrees.Y = value Then Return
                Dim r = Transform.RotationEulerDegrees : r.Y = value : Transform.RotationEulerDegrees = r
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(RotationY)))
            End Set
        End Property

        <Category("Transform")>
        <DisplayName("Rotation Z")>
        <Description("Rotation around Z axis in degrees.")>
        <Range(-180.0, 180.0)>
        Public Property RotationZ As Single
            Get
                Return Transform.RotationEulerDegrees.Z
            End Get
            Set(value As Single)
                If Transform.RotationEulerDegrees.Z = value Then Return
                ' Rotation Z follows the same rule as X and Y, with no wrapping or clamping to the
                ' advertised range.
                Dim r = Transform.RotationEulerDegrees : r.Z = value : Transform.RotationEulerDegrees = r
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(RotationZ)))
            End Set
        End Property

        '  Scale 
        <Category("Transform")>
        <DisplayName("Scale X")>
        <Description("Scale along X axis.")>
        <Range(0.001, 1000.0)>
        Public Property ScaleX As Single
            Get
                Return Transform.Scale.X
            End Get
            Set(value As Single)
                ' The setter has no lower bound of its own. Item reports values at or below 0.0001
                ' for display, so a zero or negative scale can still be stored.
                If Transform.Scale.X = value Then Return
                ' The scale vector is copied out, one component changed, and the whole vector
                ' written back, as with position and rotation.
                Dim s = Transform.Scale : s.X = value : Transform.Scale = s
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(ScaleX)))
            End Set
        End Property

        <Category("Transform")>
        <DisplayName("Scale Y")>
        <Description("Scale along Y axis.")>
        <Range(0.001, 1000.0)>
        Public Property ScaleY As Single
            Get
                Return Transform.Scale.Y
            End Get
            Set(value As Single)
                If Transform.Scale.Y = value Then Return
                Dim s = Transform.Scale : s.Y = value : Transform.Scale = s
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(ScaleY)))
            End Set
        End Property

        <Category("Transform")>
        <DisplayName("Scale Z")>
        <Description("Scale along Z axis.")>
        <Range(0.001, 1000.0)>
        Public Property ScaleZ As Single
            Get
                Return Transform.Scale.Z
            End Get
            Set(value As Single)
                If Transform.Scale.Z = value Then Return
                ' The Z scale is written back together with the unchanged X and Y scales.
                Dim s = Transform.Scale : s.Z = value : Transform.Scale = s
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(ScaleZ)))
            End Set
        End Property

        ''' <summary>Initializes a new instance of SceneNode.</summary>
        Public Sub New()
            ' Children is created first, so a node always starts with an empty child collection.
            ' CloneTree relies on this when it adds copied children.
            Children = New ObservableCollection(Of SceneNode)()
            _isVisible = True
            ' Assigned through the property rather than the field, so the transform's change
            ' handler is attached from the start.
            Me.Transform = New TransformComponent()
            ' Each constructed node gets its own identity, including every copy made by CloneTree,
            ' unless SetNodeIdForClone later overwrites it.
            _nodeId = Guid.NewGuid()
        End Sub

        Public Sub New(name As String)
            ' Runs the parameterless constructor first, so children, visibility, transform and id
            ' are set up before the name is stored without raising an event.
            Me.New()
            _name = name
        End Sub

        ''' <summary>Stable node identity, independent of Name.</summary>
        <Browsable(False)>
        Public ReadOnly Property NodeId As Guid
            Get
                Return _nodeId
            End Get
        End Property

        ''' <summary>
        ''' Only CloneTree calls this, when DeepClone is asked to keep identities. It overwrites the
        ''' fresh id the copy got from its constructor and raises no event.
        ''' </summary>
        Friend Sub SetNodeIdForClone(id As Guid)
            _nodeId = id
        End Sub

        ''' <summary>Semantic node category.</summary>
        <Category("General")>
        <DisplayName("Node Kind")>
        <Description("Explicit scene behavior; names never determine geometry.")>
        Public Property Kind As SceneNodeKind
            Get
                Return _kind
            End Get
            Set(value As SceneNodeKind)
                ' Changing Kind does not recheck stored ObjectValues. The check against Kind
                ' happens only when ObjectValues itself is assigned.
                If _kind = value Then Return
                _kind = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Kind)))
            End Set
        End Property

        ''' <summary>Operation applied between this CSG node's ordered operands; separate from the node's operation in its parent.</summary>
        <Category("CSG")>
        <DisplayName("Operand Operation")>
        <Description("Operation between this CSG node's ordered children; separate from its operation in the parent.")>
        Public Property CsgOperation As BooleanMode
            Get
                Return _csgOperation
            End Get
            Set(value As BooleanMode)
                If _csgOperation = value Then Return
                _csgOperation = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(CsgOperation)))
            End Set
        End Property

        <Category("CSG")>
        <DisplayName("Operand Blend Radius")>
        <Description("World-space smoothing between CSG operands; zero gives a hard boolean.")>
        Public Property CsgBlendRadius As Single
            Get
                Return _csgBlendRadius
            End Get
            Set(value As Single)
                ' Rejects NaN, infinities and negatives. The check comes before the
                ' unchanged-value test, so invalid input always throws, and zero, the hard boolean
                ' case, is accepted.
                If Not Single.IsFinite(value) OrElse value < 0 Then Throw New ArgumentOutOfRangeException(NameOf(value))
                If _csgBlendRadius = value Then Return
                _csgBlendRadius = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(CsgBlendRadius)))
            End Set
        End Property

        <Category("CSG")>
        <DisplayName("Operand Blend Shape")>
        <Description("Profile of the blend between CSG operands.")>
        Public Property CsgBlendShape As BlendShape
            Get
                Return _csgBlendShape
            End Get
            Set(value As BlendShape)
                If _csgBlendShape = value Then Return
                _csgBlendShape = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(CsgBlendShape)))
            End Set
        End Property

        <Category("CSG")>
        <DisplayName("Operand Edge Softness")>
        <Description("For a detail mode between CSG operands: how far its edges are rounded off (0 keeps them sharp).")>
        Public Property CsgEdgeSoftness As Single
            Get
                Return _csgEdgeSoftness
            End Get
            Set(value As Single)
                ' Same finite, non-negative rule as CsgBlendRadius, with zero as the default.
                If Not Single.IsFinite(value) OrElse value < 0 Then Throw New ArgumentOutOfRangeException(NameOf(value))
                If _csgEdgeSoftness = value Then Return
                _csgEdgeSoftness = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(CsgEdgeSoftness)))
            End Set
        End Property

        <Category("CSG")>
        <DisplayName("Operand Blend Steps")>
        <Description("Number of stairs or columns in the blend between CSG operands.")>
        Public Property CsgBlendSteps As Integer
            Get
                Return _csgBlendSteps
            End Get
            Set(value As Integer)
                ' Range is 1 through MaxBlendSteps (16). For example, 0 and 17 throw, while 16 is
                ' accepted.
                If value < 1 OrElse value > MaxBlendSteps Then Throw New ArgumentOutOfRangeException(NameOf(value))
                If _csgBlendSteps = value Then Return
                _csgBlendSteps = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(CsgBlendSteps)))
            End Set
        End Property

        ''' <summary>Gets or sets the user-defined name of the scene node.</summary>
        <Category("General")>
        <DisplayName("Name")>
        <Description("Display name of the scene node.")>
        Public Property Name As String
            Get
                Return _name
            End Get
            Set(value As String)
                ' The setter accepts any string, including empty or whitespace. Item is what
                ' reports such a name as an error.
                If _name = value Then Return
                _name = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Name)))
            End Set
        End Property

        ''' <summary>Gets or sets whether the node is visible in the viewport.</summary>
        <Category("General")>
        <DisplayName("Visible")>
        <Description("Toggles visibility of this node in the viewport.")>
        Public Property IsVisible As Boolean
            Get
                Return _isVisible
            End Get
            Set(value As Boolean)
                If _isVisible = value Then Return
                _isVisible = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(IsVisible)))
            End Set
        End Property

        ''' <summary>Gets or sets the primitive type of the SDF.</summary>
        <Category("Primitive")>
        <DisplayName("Primitive Type")>
        <Description("Type of SDF primitive for this node.")>
        Public Property Primitive As PrimitiveType
            Get
                Return _primitive
            End Get
            Set(value As PrimitiveType)
                ' Choosing any known primitive type also switches Kind to Primitive, which raises
                ' the Kind event before the Primitive event. Setting Unknown leaves Kind as it
                ' was, so a Primitive node set back to Unknown stays Primitive.
                If _primitive <> value Then
                    _primitive = value
                    If value <> PrimitiveType.Unknown Then Kind = SceneNodeKind.Primitive
                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Primitive)))
                End If
            End Set
        End Property

        ''' <summary>Gets or sets the primitive parameters of the SDF.</summary>
        <Category("Primitive")>
        <DisplayName("Parameters")>
        <Description("Primitive-specific parameters. Order depends on the selected primitive type.")>
        Public Property PrimitiveParameters As Single()
            Get
                Return _primitiveParameters
            End Get
            Set(value As Single())
                ' Equality is by reference only, so a different array with the same numbers still
                ' raises. Nothing is stored as an empty array. The getter hands out the stored
                ' array itself, so in-place edits change the node without an event.
                If ReferenceEquals(_primitiveParameters, value) Then Return
                _primitiveParameters = If(value, Array.Empty(Of Single))
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(PrimitiveParameters)))
            End Set
        End Property

        ''' <summary>Sets the primitive combining operation (Add / Subtract).</summary>
        <Category("Primitive")>
        <DisplayName("Boolean Mode")>
        <Description("Boolean operation applied when combining with the scene.")>
        Public Property BooleanOperation As BooleanMode
            Get
                Return _booleanMode
            End Get
            Set(value As BooleanMode)
                ' BooleanModeDisplay is raised as well, because its text is derived from this
                ' value.
                If _booleanMode = value Then Return
                _booleanMode = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(BooleanOperation)))
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(BooleanModeDisplay)))
            End Set
        End Property

        ''' <summary>How this shape's material grades into the scene's where the two are combined.</summary>
        <Category("Primitive")>
        <DisplayName("Material Blend")>
        <Description("How this shape's material meets the scene's where they are combined.")>
        Public Property SmoothingMaterialBlend As MaterialBlend
            Get
                Return _smoothingMaterialBlend
            End Get
            Set(value As MaterialBlend)
                If _smoothingMaterialBlend = value Then Return
                _smoothingMaterialBlend = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(SmoothingMaterialBlend)))
            End Set
        End Property

        <Category("Primitive")>
        <DisplayName("Material Blend Width")>
        <Description("Distance over which the materials mix; zero uses the blend radius.")>
        Public Property SmoothingMaterialWidth As Single
            Get
                Return _smoothingMaterialWidth
            End Get
            Set(value As Single)
                ' Same finite, non-negative rule as the other blend widths and radii. Zero is
                ' allowed.
                If Not Single.IsFinite(value) OrElse value < 0 Then Throw New ArgumentOutOfRangeException(NameOf(value))
                If _smoothingMaterialWidth = value Then Return
                _smoothingMaterialWidth = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(SmoothingMaterialWidth)))
            End Set
        End Property

        ''' <summary>How the materials of this CSG node's operands grade together: how final material is blended where two operands meet inside this node.</summary>
        <Category("CSG")>
        <DisplayName("Operand Material Blend")>
        <Description("How the materials of this CSG node's operands meet.")>
        Public Property CsgMaterialBlend As MaterialBlend
            Get
                Return _csgMaterialBlend
            End Get
            Set(value As MaterialBlend)
                If _csgMaterialBlend = value Then Return
                _csgMaterialBlend = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(CsgMaterialBlend)))
            End Set
        End Property

        <Category("CSG")>
        <DisplayName("Operand Material Blend Width")>
        <Description("Distance over which the operands' materials mix; zero uses the blend radius.")>
        Public Property CsgMaterialWidth As Single
            Get
                Return _csgMaterialWidth
            End Get
            Set(value As Single)
                If Not Single.IsFinite(value) OrElse value < 0 Then Throw New ArgumentOutOfRangeException(NameOf(value))
                ' The unchanged-value test runs after validation, so a rejected value never
                ' reaches the field.
                If _csgMaterialWidth = value Then Return
                _csgMaterialWidth = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(CsgMaterialWidth)))
            End Set
        End Property

        ''' <summary>Gets or sets the smoothing shape of the blend with the scene.</summary>
        <Category("Primitive")>
        <DisplayName("Smoothing Shape")>
        <Description("Profile of the blend with the scene.")>
        Public Property SmoothingShape As BlendShape
            Get
                Return _smoothingShape
            End Get
            Set(value As BlendShape)
                If _smoothingShape = value Then Return
                _smoothingShape = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(SmoothingShape)))
            End Set
        End Property

        ''' <summary>Gets or sets the step count of the blend with the scene.</summary>
        <Category("Primitive")>
        <DisplayName("Smoothing Steps")>
        <Description("Number of stairs or columns in the blend with the scene.")>
        Public Property SmoothingSteps As Integer
            Get
                Return _smoothingSteps
            End Get
            Set(value As Integer)
                ' Same bounds as CsgBlendSteps, from 1 through MaxBlendSteps, checked
                ' independently for the blend with the scene.
                If value < 1 OrElse value > MaxBlendSteps Then Throw New ArgumentOutOfRangeException(NameOf(value))
                If _smoothingSteps = value Then Return
                _smoothingSteps = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(SmoothingSteps)))
            End Set
        End Property

        <Category("Primitive")>
        <DisplayName("Edge Softness")>
        <Description("For a detail mode: how far its edges are rounded off, in the smoothing shape (0 keeps them sharp).")>
        Public Property EdgeSoftness As Single
            Get
                Return _edgeSoftness
            End Get
            Set(value As Single)
                ' Finite and non-negative only. Zero, the default, keeps edges sharp.
                If Not Single.IsFinite(value) OrElse value < 0 Then Throw New ArgumentOutOfRangeException(NameOf(value))
                If _edgeSoftness = value Then Return
                _edgeSoftness = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(EdgeSoftness)))
            End Set
        End Property

        ''' <summary>Gets or sets the blend radius for smooth boolean operations.</summary>
        <Category("Primitive")>
        <DisplayName("Smoothing Radius")>
        <Description("Blend radius for smooth boolean operations. 0 disables smoothing.")>
        <Range(0.0, 100000.0)>
        Public Property SmoothingRadius As Single
            Get
                Return _smoothingRadius
            End Get
            Set(value As Single)
                ' Negative input is clamped rather than rejected. For example, -2 becomes 0, which
                ' then returns early if the radius was already 0.
                Dim v = If(value < 0.0F, 0.0F, value)
                If _smoothingRadius = v Then Return
                _smoothingRadius = v
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(SmoothingRadius)))
            End Set
        End Property

        ''' <summary>Rounding radius or onion shell half thickness, according to Surface Mode.</summary>
        <Category("Primitive")>
        <DisplayName("Surface Amount")>
        <Description("Rounding radius or onion shell half thickness, according to Surface mode.")>
        <Range(0.0, 100000.0)>
        Public Property SelfSmoothRadius As Single
            Get
                Return _selfSmoothRadius
            End Get
            Set(value As Single)
                ' Same clamp as SmoothingRadius. For example, -0.5 is stored as 0, and positive
                ' values pass through unchanged.
                Dim sanitized = If(value < 0.0F, 0.0F, value)
                If _selfSmoothRadius = sanitized Then Return
                _selfSmoothRadius = sanitized
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(SelfSmoothRadius)))
            End Set
        End Property

        ''' <summary>Sweep angle in degrees around local Y, centered on local +X.</summary>
        <Category("Primitive")>
        <DisplayName("Revolution Angle")>
        <Description("Sweep angle in degrees around local Y, centered on local +X. Greater than 0 and at most 360.")>
        <Range(0.001, 360.0)>
        Public Property RevolutionAngleDegrees As Single
            Get
                Return _revolutionAngleDegrees
            End Get
            Set(value As Single)
                ' No range check here. Values outside the advertised 0.001 to 360 are stored, and
                ' only Item reports them, for example 0 or 400.
                If _revolutionAngleDegrees = value Then Return
                _revolutionAngleDegrees = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(RevolutionAngleDegrees)))
            End Set
        End Property

        <Category("Primitive")>
        <DisplayName("Surface mode")>
        <Description("Round the boundary or create a constant-thickness shell.")>
        Public Property SelfFieldModeValue As SelfFieldMode
            Get
                Return _selfFieldMode
            End Get
            Set(value As SelfFieldMode)
                If _selfFieldMode = value Then Return
                _selfFieldMode = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(SelfFieldModeValue)))
            End Set
        End Property

        <Category("Primitive")>
        <DisplayName("Onion Layers")>
        <Description("Number of shells, starting at the original surface and continuing inward.")>
        <Range(1, 32)>
        Public Property OnionLayerCount As Integer
            Get
                Return _onionLayerCount
            End Get
            Set(value As Integer)
                ' Any integer is stored. The 1 to 32 limit from the Range attribute is checked
                ' only by Item.
                If _onionLayerCount = value Then Return
                _onionLayerCount = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(OnionLayerCount)))
            End Set
        End Property

        <Category("Primitive")>
        <DisplayName("Onion Spacing")>
        <Description("Distance between shell centers in local scene units.")>
        <Range(0.0001, 1000000.0)>
        Public Property OnionLayerSpacing As Single
            Get
                Return _onionLayerSpacing
            End Get
            Set(value As Single)
                ' Any value is stored, including zero or negatives. Item reports spacing that is
                ' not finite, not positive, or above one million.
                If _onionLayerSpacing = value Then Return
                _onionLayerSpacing = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(OnionLayerSpacing)))
            End Set
        End Property

        <Category("Primitive")>
        <DisplayName("Elongation")>
        <Description("Extend the primitive in each local axis while preserving its field distance.")>
        Public Property Elongation As System.Numerics.Vector3
            Get
                Return _elongation
            End Get
            Set(value As System.Numerics.Vector3)
                ' Vector3 equality compares all three components exactly, so changing any one axis
                ' raises the event.
                If _elongation = value Then Return
                _elongation = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Elongation)))
            End Set
        End Property

        ' ================================================================
        ' Animation: this node's own animation channel, plus the timeline
        ' length, frame rate and looping. All are cloned by DeepClone.
        ' ================================================================

        ''' <summary>This node's animation channel.</summary>
        <Browsable(False)>
        Public Property Animation As NodeAnimation
            Get
                Return _animation
            End Get
            Set(value As NodeAnimation)
                ' Nothing is rejected, so _animation is never Nothing and the Equals call below
                ' can always run. Equality, not reference identity, decides whether the event
                ' fires.
                If value Is Nothing Then Throw New ArgumentNullException("value")
                If _animation.Equals(value) Then Return
                _animation = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Animation)))
            End Set
        End Property

        ''' <summary>Length of the timeline, in seconds.</summary>
        <Browsable(False)>
        Public Property TimelineLength As Single
            Get
                Return _timelineLength
            End Get
            Set(value As Single)
                ' Accepts finite lengths from 0.01 through 100000 seconds. For example, 0 or
                ' infinity throws.
                If Not Single.IsFinite(value) OrElse value < 0.01F OrElse value > 100000.0F Then Throw New ArgumentOutOfRangeException(NameOf(value))
                If _timelineLength = value Then Return
                _timelineLength = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(TimelineLength)))
            End Set
        End Property

        ''' <summary>Timeline frame rate.</summary>
        <Browsable(False)>
        Public Property TimelineFps As Integer
            Get
                Return _timelineFps
            End Get
            Set(value As Integer)
                ' Accepts 1 through 240 frames per second. For example, 0 and 241 throw.
                If value < 1 OrElse value > 240 Then Throw New ArgumentOutOfRangeException(NameOf(value))
                If _timelineFps = value Then Return
                _timelineFps = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(TimelineFps)))
            End Set
        End Property

        ''' <summary>True when the timeline loops.</summary>
        <Browsable(False)>
        Public Property TimelineLoop As Boolean
            Get
                Return _timelineLoop
            End Get
            Set(value As Boolean)
                If _timelineLoop = value Then Return
                _timelineLoop = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(TimelineLoop)))
            End Set
        End Property

        ' ================================================================
        ' Bone: a rig bone's reach and IK link.
        ' ================================================================

        ''' <summary>How far the bone runs along its own Y axis.</summary>
        <Category("Bone")>
        <DisplayName("Length")>
        <Description("How far the bone runs along its own Y axis.")>
        Public Property BoneLength As Single
            Get
                Return _boneLength
            End Get
            Set(value As Single)
                ' Accepts finite lengths from 0.0001 through one million.
                If Not Single.IsFinite(value) OrElse value < 0.0001F OrElse value > 1000000.0F Then Throw New ArgumentOutOfRangeException(NameOf(value))
                If _boneLength = value Then Return
                _boneLength = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(BoneLength)))
            End Set
        End Property

        ''' <summary>The pole or target an IK bone reaches for, or Guid.Empty for none.</summary>
        <Browsable(False)>
        Public Property IkTarget As Guid
            Get
                Return _ikTarget
            End Get
            Set(value As Guid)
                ' Stored without any check that the id names an existing node. Guid.Empty clears
                ' the target.
                If _ikTarget = value Then Return
                _ikTarget = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(IkTarget)))
            End Set
        End Property

        ''' <summary>How many bones, this one and its parents, turn to reach the IK target.</summary>
        <Category("Bone")>
        <DisplayName("IK Chain")>
        <Description("How many bones, this one and its parents, turn to reach the IK target.")>
        Public Property IkChain As Integer
            Get
                Return _ikChain
            End Get
            Set(value As Integer)
                ' Shares the 1 to MaxBlendSteps bound with the blend step counts, so at most 16
                ' bones can take part in one chain.
                If value < 1 OrElse value > MaxBlendSteps Then Throw New ArgumentOutOfRangeException(NameOf(value))
                If _ikChain = value Then Return
                _ikChain = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(IkChain)))
            End Set
        End Property

        ''' <summary>The node's rig.</summary>
        ''' <exception cref="ArgumentOutOfRangeException">A rig whose ValidationError reports a problem.</exception>
        <Browsable(False)>
        Public Property Rig As NodeRig
            Get
                Return _rig
            End Get
            Set(value As NodeRig)
                ' Nothing is turned into NodeRig.None before validation. The stored rig is
                ' therefore never Nothing, and DeepClone can call IsNone on it without a null
                ' check.
                If value Is Nothing Then value = NodeRig.None
                Dim problem = value.ValidationError()
                ' A message from ValidationError becomes the exception text, and an invalid rig is
                ' never stored.
                If problem IsNot Nothing Then Throw New ArgumentOutOfRangeException("value", problem)
                If _rig.Equals(value) Then Return
                _rig = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Rig)))
            End Set
        End Property

        ' ================================================================
        ' Camera: the camera's dolly.
        ' ================================================================

        ''' <summary>The camera's dolly.</summary>
        ''' <exception cref="ArgumentException">A dolly whose ValidationError reports a problem.</exception>
        <Browsable(False)>
        Public Property Dolly As CameraDolly
            Get
                Return _dolly
            End Get
            Set(value As CameraDolly)
                ' Nothing is accepted and clears the dolly, because the null-conditional call
                ' yields no message. Equals here is the shared Object.Equals, which also handles
                ' either side being Nothing.
                Dim Invalid = value?.ValidationError()
                If Invalid IsNot Nothing Then Throw New ArgumentException(Invalid, NameOf(value))
                If Equals(_dolly, value) Then Return
                _dolly = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Dolly)))
            End Set
        End Property

        ''' <summary>The node's object values, handed out as a copy.</summary>
        ''' <exception cref="ArgumentException">Values that SceneObjects.ValidationError rejects for the node's kind.</exception>
        <Browsable(False)>
        Public Property ObjectValues As Single()
            Get
                ' Returns a fresh copy on each call, so changing the returned array has no effect
                ' on the node. Nothing stays Nothing.
                Return If(_objectValues IsNot Nothing, CType(_objectValues.Clone(), Single()), Nothing)
            End Get
            Set(value As Single())
                ' Validation uses the current Kind, so when both change, Kind must be set first,
                ' which is the order CloneTree follows.
                Dim Invalid = SceneObjects.ValidationError(Kind, value)
                If Invalid IsNot Nothing Then Throw New ArgumentException(Invalid, NameOf(value))
                If value Is Nothing AndAlso _objectValues Is Nothing Then Return
                ' Compares contents, so assigning an equal copy raises nothing. One side Nothing
                ' and the other not always counts as a change.
                If value IsNot Nothing AndAlso _objectValues IsNot Nothing AndAlso value.SequenceEqual(_objectValues) Then Return
                _objectValues = If(value Is Nothing, Nothing, CType(value.Clone(), Single()))
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(ObjectValues)))
            End Set
        End Property

        ' ================================================================
        ' Skin: how the node's mesh is bound to bones.
        ' ================================================================

        ''' <summary>The root bone a mesh is skinned over; Guid.Empty until skinned.</summary>
        <Browsable(False)>
        Public Property SkinRoot As Guid
            Get
                Return _skinRoot
            End Get
            Set(value As Guid)
                If _skinRoot = value Then Return
                _skinRoot = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(SkinRoot)))
            End Set
        End Property

        ''' <summary>How many bones below the root bend the skin; 0 for all of them.</summary>
        <Category("Skin")>
        <DisplayName("Depth")>
        <Description("How many bones deep below the root bone bend the surface; 0 for all.")>
        Public Property SkinDepth As Integer
            Get
                Return _skinDepth
            End Get
            Set(value As Integer)
                ' Accepts 0 through 32. For example, 33 throws.
                If value < 0 OrElse value > 32 Then Throw New ArgumentOutOfRangeException(NameOf(value))
                If _skinDepth = value Then Return
                _skinDepth = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(SkinDepth)))
            End Set
        End Property

        ''' <summary>How quickly a bone's grip on the surface falls off: low values bend joints over a long stretch, high values crease them.</summary>
        <Category("Skin")>
        <DisplayName("Sharpness")>
        <Description("How quickly a bone's hold on the surface falls off: low values bend joints over a long stretch, high values crease them.")>
        Public Property SkinSharpness As Single
            Get
                Return _skinSharpness
            End Get
            Set(value As Single)
                ' Accepts finite values from 1 through 8, with a default of 4.
                If Not Single.IsFinite(value) OrElse value < 1.0F OrElse value > 8.0F Then Throw New ArgumentOutOfRangeException(NameOf(value))
                If _skinSharpness = value Then Return
                _skinSharpness = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(SkinSharpness)))
            End Set
        End Property

        ''' <summary>The skin binding data of the node.</summary>
        <Browsable(False)>
        Public Property SkinPose As SkinBinding

        ' ================================================================
        ' Mesh: a model the scene carries as a triangle mesh.
        ' ================================================================

        ''' <summary>The model file path. A path is capped at 1024 characters and one line.</summary>
        ''' <exception cref="ArgumentOutOfRangeException">A path longer than 1024 characters or containing a control character.</exception>
        <Browsable(False)>
        Public Property MeshSource As String
            Get
                Return _meshSource
            End Get
            Set(value As String)
                ' Nothing becomes an empty string, so the stored path is never Nothing.
                value = If(value, "")
                ' Char.IsControl also matches line breaks and tabs, so a pasted path with a
                ' trailing newline is rejected, as is any path of 1025 characters or more.
                If value.Length > 1024 OrElse value.Any(Function(character) Char.IsControl(character)) _
                   Then Throw New ArgumentOutOfRangeException(NameOf(value), "A model path must be one line of at most 1024 characters.")
                If _meshSource = value Then Return
                _meshSource = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(MeshSource)))
            End Set
        End Property

        ''' <summary>The bone ids a model's mesh is skinned over.</summary>
        <Browsable(False)>
        Public Property MeshJoints As Guid()
            Get
                Return _meshJoints
            End Get
            Set(value As Guid())
                ' The incoming array is copied. The getter, however, returns the stored array
                ' itself, so in-place edits through the getter bypass this setter and its event.
                value = If(value, Array.Empty(Of Guid))
                ' Compares ids in order, so the same joints in a different order count as a
                ' change.
                If _meshJoints.SequenceEqual(value) Then Return
                _meshJoints = CType(value.Clone(), Guid())
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(MeshJoints)))
            End Set
        End Property

        ''' <summary>The clips a model carries.</summary>
        ''' <exception cref="ArgumentOutOfRangeException">A model carries at most 1024 clips, each named and with a file.</exception>
        <Browsable(False)>
        Public Property MeshClips As AnimationClip()
            Get
                Return _meshClips
            End Get
            Set(value As AnimationClip())
                value = If(value, Array.Empty(Of AnimationClip))
                ' Checks the count first, then each clip. A clip that is Nothing, a Source over
                ' 1024 characters or a Name over 200 characters throws. The field is written only
                ' after every check passes.
                If value.Length > 1024 OrElse value.Any(Function(clip) clip Is Nothing OrElse clip.Source.Length > 1024 OrElse clip.Name.Length > 200) _
                    Then Throw New ArgumentOutOfRangeException(NameOf(value), "A mesh has at most 1024 clips, each named and with a file.")

                ' SequenceEqual uses each clip's own equality, and the setter returns early only
                ' when every clip matches in order.
                If _meshClips.SequenceEqual(value) Then Return
                _meshClips = CType(value.Clone(), AnimationClip())
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(MeshClips)))
            End Set
        End Property

        ''' <summary>The strips a model plays from its clips.</summary>
        ''' <exception cref="ArgumentOutOfRangeException">More than 4096 strips, or a missing or invalid strip.</exception>
        <Browsable(False)>
        Public Property MeshStrips As ClipStrip()
            Get
                Return _meshStrips
            End Get
            Set(value As ClipStrip())
                value = If(value, Array.Empty(Of ClipStrip))
                If value.Length > 4096 Then Throw New ArgumentOutOfRangeException(NameOf(value), "A mesh has at most 4096 strips.")

                ' Every strip is checked before anything is stored, and the first message found is
                ' thrown. A Nothing entry is reported as a missing strip.
                For Each strip In value
                    Dim Invalid = If(strip Is Nothing, "A strip is missing.", strip.ValidationError())
                    If Invalid IsNot Nothing Then Throw New ArgumentOutOfRangeException(NameOf(value), Invalid)
                Next

                If _meshStrips.SequenceEqual(value) Then Return
                _meshStrips = CType(value.Clone(), ClipStrip())
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(MeshStrips)))
            End Set
        End Property

        ''' <summary>The crease angle a model's normals share across, in degrees.</summary>
        ''' <exception cref="ArgumentOutOfRangeException">A smoothing angle outside zero to a hundred and eighty degrees.</exception>
        <Browsable(False)>
        Public Property MeshSmoothAngle As Single
            Get
                Return _meshSmoothAngle
            End Get
            Set(value As Single)
                ' Accepts finite angles from 0 through 180 degrees. For example, -1 and 181 both
                ' throw.
                If Not Single.IsFinite(value) OrElse value < 0.0F OrElse value > 180.0F _
                    Then Throw New ArgumentOutOfRangeException(NameOf(value), "A smoothing angle is between 0 and 180 degrees.")

                If _meshSmoothAngle = value Then Return
                _meshSmoothAngle = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(MeshSmoothAngle)))
            End Set
        End Property

        ''' <summary>The surface materials of a model mesh, in order.</summary>
        <Browsable(False)>
        Public Property MeshMaterials As SurfaceMaterial()
            Get
                Return _meshMaterials
            End Get
            Set(value As SurfaceMaterial())
                value = If(value, Array.Empty(Of SurfaceMaterial))
                If value.Length > 4096 Then Throw New ArgumentOutOfRangeException(NameOf(value), "A mesh has at most 4096 materials.")
                For Each surfaceMaterial In value
                    ' Nothing entries are allowed here, because the null-conditional call gives no
                    ' message, so a material array may hold gaps.
                    Dim Invalid = surfaceMaterial?.ValidationError()
                    If Invalid IsNot Nothing Then Throw New ArgumentOutOfRangeException(NameOf(value), Invalid)
                Next

                ' Compared pair by pair with Object.Equals, which handles Nothing entries on
                ' either side. Arrays of different length always count as changed.
                If _meshMaterials.Length = value.Length AndAlso
                   _meshMaterials.Zip(value).All(Function(pair) Object.Equals(pair.Item1, pair.Item2)) Then Return
                _meshMaterials = CType(value.Clone(), SurfaceMaterial())
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(MeshMaterials)))
            End Set
        End Property

        ''' <summary>Per-joint pose matrices of the mesh.</summary>
        <Browsable(False)>
        Public Property MeshPose As System.Numerics.Matrix4x4()

        ''' <summary>
        ''' A plain auto-property that raises no change notification. CloneTree does not copy it, so
        ''' a clone starts at Vector3.Zero.
        ''' </summary>
        <Browsable(False)>
        Public Property Carried As System.Numerics.Vector3

        ''' <summary>The surface material this node is finished with.</summary>
        ''' <exception cref="ArgumentNullException">Nothing in the place of a material.</exception>
        <Browsable(False)>
        Public Property Material As SurfaceMaterial
            Get
                Return _material
            End Get
            Set(value As SurfaceMaterial)
                ' Nothing is rejected, which keeps _material assigned, so the Equals call below
                ' always has an instance.
                If value Is Nothing Then Throw New ArgumentNullException(NameOf(value))
                If _material.Equals(value) Then Return
                _material = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Material)))
            End Set
        End Property

        <Category("Primitive")>
        <DisplayName("Extruder")>
        <Description("The printer's extruder that prints this primitive when the scene is sliced, counted from zero.")>
        Public Property Extruder As Integer
            Get
                Return _extruder
            End Get
            Set(value As Integer)
                ' Accepts 0 through MaxExtruder. For example, -1 and 8 throw.
                If value < 0 OrElse value > MaxExtruder Then Throw New ArgumentOutOfRangeException(NameOf(value))
                If _extruder = value Then Return
                _extruder = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Extruder)))
            End Set
        End Property

        ''' <summary>Defines how the primitive surface is geometrically deformed.</summary>
        <Browsable(False)>
        Public Property Deformation As PrimitiveDeformation
            Get
                Return _deformation
            End Get
            Set(value As PrimitiveDeformation)
                ' _deformation starts as PrimitiveDeformation.None, and an equal deformation
                ' raises nothing.
                If _deformation.Equals(value) Then Return
                _deformation = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Deformation)))
            End Set
        End Property

        <Browsable(False)>
        Public ReadOnly Property BooleanModeDisplay As String
            Get
                ' For example, SymmetricDifference shows as "Xor" and PanelCutter as "Panel
                ' cutter". Paint through Indent fall to ToString, so Paint shows as "Paint".
                Select Case _booleanMode
                    Case BooleanMode.Union : Return "Union"
                    Case BooleanMode.Subtract : Return "Subtract"
                    Case BooleanMode.Intersect : Return "Intersect"
                    Case BooleanMode.SymmetricDifference : Return "Xor"
                    Case BooleanMode.PanelCutter : Return "Panel cutter"
                    Case Else
                        Return _booleanMode.ToString()
                End Select
            End Get
        End Property

        ''' <summary>Gets this object children.</summary>
        <Category("General")>
        <DisplayName("Children")>
        <Browsable(False)>
        Public Property Children As ObservableCollection(Of SceneNode)

        ''' <summary>Returns a deep clone of the complete subtree.</summary>
        ''' <param name="preserveNodeIds">Duplication assigns a new identity and repairs intra-subtree references. Undo/redo replay may preserve identity because those references deliberately point outside the restored node.</param>
        Public Function DeepClone(Optional preserveNodeIds As Boolean = False) As SceneNode
            ' CloneTree copies every node, giving each a new id unless preserveNodeIds is set.
            ' With preserved ids the copy's references are already right, so it is returned as is.
            Dim clone = CloneTree(preserveNodeIds)
            If preserveNodeIds Then Return clone

            ' Maps each original id in the subtree to the id of its copy. The map is filled
            ' completely before any reference is rewritten.
            Dim oldToNew As New Dictionary(Of Guid, Guid)()

            Dim mapIdentities As Action(Of SceneNode, SceneNode) = Nothing
            ' Walks the original and the copy together by child index. This relies on CloneTree
            ' adding children in their original order, so child i of the copy is the clone of
            ' child i of the original.
            mapIdentities = Sub(original, copy)
                                oldToNew(original.NodeId) = copy.NodeId
                                For index = 0 To original.Children.Count - 1
                                    mapIdentities(original.Children(index), copy.Children(index))
                                Next
                            End Sub
            mapIdentities(Me, clone)

            ' Ids outside the subtree are not in the map and come back unchanged, and so does
            ' Guid.Empty. For example, an IkTarget pointing at a sibling of the cloned root still
            ' points at that sibling.
            Dim translate As Func(Of Guid, Guid) =
                Function(id)
                    Dim newId As Guid
                    Return If(oldToNew.TryGetValue(id, newId), newId, id)
                End Function

            Dim repairReferences As Action(Of SceneNode) = Nothing
            ' Each assignment goes through the validating setters and raises events on the copy.
            ' The rig is rebuilt with only the pole and the constraint targets translated, and
            ' every other rig value is copied as is.
            repairReferences = Sub(node)
                                   node.IkTarget = translate(node.IkTarget)
                                   node.SkinRoot = translate(node.SkinRoot)
                                   node.MeshJoints = node.MeshJoints.Select(translate).ToArray()
                                   ' A None rig has no references to repair, so it is left alone.
                                   If Not node.Rig.IsNone Then
                                       node.Rig = New NodeRig(translate(node.Rig.IkPole), node.Rig.IkOrient, node.Rig.Limited,
                                                              node.Rig.LimitMin, node.Rig.LimitMax,
                                                              node.Rig.Constraints().Select(
                                                                  Function(c) New NodeConstraint(c.Kind, translate(c.Target), c.Influence)))
                                   End If
                                   For Each descendant In node.Children
                                       repairReferences(descendant)
                                   Next
                               End Sub
            repairReferences(clone)
            Return clone
        End Function

        ''' <summary>
        ''' Copies this node's values and recurses into its children. Arrays are either copied here
        ''' or copied by their setters, so the copy shares no array with the original.
        ''' </summary>
        Private Function CloneTree(preserveNodeIds As Boolean) As SceneNode
            ' Order inside the initializer matters. Primitive comes before Kind, so a Mesh node
            ' with a Sphere primitive briefly becomes Primitive and is then set back to Mesh. Kind
            ' also comes before ObjectValues, because that setter validates against Kind.
            Dim copy As New SceneNode(Name) With {
                        .IsVisible = IsVisible,
                        .Primitive = Primitive,
                        .Kind = Kind,
                        .CsgOperation = CsgOperation,
                        .CsgBlendRadius = CsgBlendRadius,
                        .PrimitiveParameters = If(PrimitiveParameters Is Nothing, Array.Empty(Of Single), CType(PrimitiveParameters.Clone(), Single())),
                        .RevolutionAngleDegrees = RevolutionAngleDegrees,
                        .BooleanOperation = BooleanOperation,
                        .SmoothingRadius = SmoothingRadius,
                        .SmoothingShape = SmoothingShape,
                        .SmoothingSteps = SmoothingSteps,
                        .CsgBlendShape = CsgBlendShape,
                        .CsgBlendSteps = CsgBlendSteps,
                        .EdgeSoftness = EdgeSoftness,
                        .CsgEdgeSoftness = CsgEdgeSoftness,
                        .SelfSmoothRadius = SelfSmoothRadius,
                        .SelfFieldModeValue = SelfFieldModeValue,
                        .OnionLayerCount = OnionLayerCount,
                        .OnionLayerSpacing = OnionLayerSpacing,
                        .Elongation = Elongation,
                        .Deformation = Deformation,
                        .Extruder = Extruder,
                        .Material = Material,
                        .Animation = Animation,
                        .TimelineLength = TimelineLength,
                        .TimelineFps = TimelineFps,
                        .TimelineLoop = TimelineLoop,
                        .BoneLength = BoneLength,
                        .IkTarget = IkTarget,
                        .IkChain = IkChain,
                        .Rig = Rig,
                        .SkinRoot = SkinRoot,
                        .SkinSharpness = SkinSharpness,
                        .SkinDepth = SkinDepth,
                        .MeshSource = MeshSource,
                        .MeshJoints = MeshJoints,
                        .MeshMaterials = MeshMaterials,
                        .MeshSmoothAngle = MeshSmoothAngle,
                        .MeshClips = MeshClips,
                        .MeshStrips = MeshStrips,
                        .ObjectValues = ObjectValues,
                        .Dolly = Dolly,
                        .SmoothingMaterialBlend = SmoothingMaterialBlend,
                        .SmoothingMaterialWidth = SmoothingMaterialWidth,
                        .CsgMaterialBlend = CsgMaterialBlend,
                        .CsgMaterialWidth = CsgMaterialWidth,
                        .Transform = New TransformComponent() With {
                            .Position = Transform.Position,
                            .RotationEulerDegrees = Transform.RotationEulerDegrees,
                            .Scale = Transform.Scale,
                            .Pivot = Transform.Pivot,
                            .Shear = Transform.Shear}
            }
            ' Runs after the initializer, overwriting the new id the constructor assigned.
            If preserveNodeIds Then copy.SetNodeIdForClone(NodeId)
            ' Children are added in their original order, which DeepClone's parallel walk depends
            ' on.
            For Each child In Children
                copy.Children.Add(child.CloneTree(preserveNodeIds))
            Next

            Return copy
        End Function

        ''' <summary>Object-level error of IDataErrorInfo; validation is done per property in Item.</summary>
        ''' <value>Always Nothing.</value>
        Public ReadOnly Property [Error] As String Implements IDataErrorInfo.Error
            Get
                ' There are no object-level errors, so every message comes from Item per property.
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' Gets the validation message for a given property on this object.
        ''' </summary>
        ''' <param name="columnName">Name of the property to check (e.g. "Name").</param>
        ''' <returns>Nothing if the value is valid; otherwise the message text.</returns>
        Public ReadOnly Property Item(columnName As String) As String Implements IDataErrorInfo.Item
            Get
                ' Unlisted property names, and listed ones whose value passes, fall through to
                ' Nothing. For example, a Name of "   " returns "Name cannot be empty.".
                Select Case columnName
                    Case NameOf(Name)
                        If String.IsNullOrWhiteSpace(Name) Then Return "Name cannot be empty."
                    Case NameOf(ScaleX)
                        ' The threshold is 0.0001, not zero, so a scale of 0.00005 is reported
                        ' although it is positive.
                        If ScaleX <= 0.0001F Then Return "Scale X must be > 0."
                    Case NameOf(ScaleY)
                        If ScaleY <= 0.0001F Then Return "Scale Y must be > 0."
                    Case NameOf(ScaleZ)
                        If ScaleZ <= 0.0001F Then Return "Scale Z must be > 0."
                    Case NameOf(PrimitiveParameters)
                        ' Only Sphere, Box, Cylinder, Capsule, Cone and Torus get parameter checks
                        ' here, and every other type returns Nothing. For example, a Box with {1,
                        ' 2} reports "Size X/Y/Z required." and one with {1, 0, 2} reports "All
                        ' sizes must be > 0.".
                        Select Case Primitive
                            Case PrimitiveType.Sphere
                                If PrimitiveParameters Is Nothing OrElse PrimitiveParameters.Length < 1 OrElse PrimitiveParameters(0) <= 0.0001F Then Return "Radius must be > 0."
                            Case PrimitiveType.Box
                                If PrimitiveParameters Is Nothing OrElse PrimitiveParameters.Length < 3 Then Return "Size X/Y/Z required."
                                If PrimitiveParameters(0) <= 0.0001F OrElse PrimitiveParameters(1) <= 0.0001F OrElse PrimitiveParameters(2) <= 0.0001F Then Return "All sizes must be > 0."
                            Case PrimitiveType.Cylinder, PrimitiveType.Capsule, PrimitiveType.Cone
                                If PrimitiveParameters Is Nothing OrElse PrimitiveParameters.Length < 2 Then Return "Radius and Height required."
                                If PrimitiveParameters(0) <= 0.0001F OrElse PrimitiveParameters(1) <= 0.0001F Then Return "Radius and Height must be > 0."
                            Case PrimitiveType.Torus
                                If PrimitiveParameters Is Nothing OrElse PrimitiveParameters.Length < 2 Then Return "Major/Minor radius required."
                                If PrimitiveParameters(0) <= 0.0001F OrElse PrimitiveParameters(1) <= 0.0001F Then Return "Radii must be > 0."
                        End Select
                    Case NameOf(SmoothingRadius)
                        If SmoothingRadius < 0.0F Then Return "Smoothing radius cannot be negative."
                    Case NameOf(SelfSmoothRadius)
                        If SelfSmoothRadius < 0.0F Then Return "Self smooth radius cannot be negative."
                    Case NameOf(SelfFieldModeValue)
                        ' Catches byte values cast into SelfFieldMode that name no member, for
                        ' example 5.
                        If Not [Enum].IsDefined(GetType(SelfFieldMode), SelfFieldModeValue) Then Return "Invalid surface mode."
                    Case NameOf(OnionLayerCount)
                        If OnionLayerCount < 1 OrElse OnionLayerCount > 32 Then Return "Onion layers must be between 1 and 32."
                    Case NameOf(OnionLayerSpacing)
                        If Not Single.IsFinite(OnionLayerSpacing) OrElse OnionLayerSpacing <= 0.0F OrElse OnionLayerSpacing > 1000000.0F Then Return "Onion spacing must be finite, positive, and at most one million."
                    Case NameOf(RevolutionAngleDegrees)
                        ' Mirrors the advertised range: the angle must be finite, above 0 and at
                        ' most 360. For example, 360 passes and 360.5 is reported.
                        If Not Single.IsFinite(RevolutionAngleDegrees) OrElse RevolutionAngleDegrees <= 0.0F OrElse RevolutionAngleDegrees > 360.0F Then Return "Revolution angle must be greater than 0 and at most 360 degrees."
                    Case NameOf(Elongation)
                        If Not Single.IsFinite(Elongation.X) OrElse Not Single.IsFinite(Elongation.Y) OrElse Not Single.IsFinite(Elongation.Z) OrElse Elongation.X < 0.0F OrElse Elongation.Y < 0.0F OrElse Elongation.Z < 0.0F Then Return "Elongation must be finite and nonnegative."
                End Select
                ' Reached when no check fails, which bound controls read as "no error".
                Return Nothing
            End Get
        End Property

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        ''' <summary>
        ''' Uses the calling member's name when none is given. The properties in this class raise
        ''' the event directly instead of calling this helper.
        ''' </summary>
        Protected Sub OnPropertyChanged(<CallerMemberName> Optional propertyName As String = Nothing)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        End Sub

    End Class

End Namespace
