' Turns mouse drags on a transform gizmo into changes to a scene node's local transform. A caller
' sets GizmoMode and ActiveAxis, then calls BeginDrag with the node, the mouse point and an
' optional parent world matrix. It then feeds each mouse move to UpdateDrag and finishes with
' EndDrag, which clears the target and resets ActiveAxis to -1. BeginDrag records the node's start
' position, rotation, scale, world matrix and world-space pivot, and sets up the line, plane or
' rotation tangent that later updates measure against. Each update casts a camera ray through the
' mouse point, works out the change in world space and maps it back into the parent's space before
' writing it to the node. Axis indices 0 to 2 name X, Y and Z, and 3 to 5 name the planes whose
' normals are Z, X and Y.
Imports System.Numerics
Imports System.Windows
Imports System.Windows.Input
Imports BradeZo.BradeZo.Core.Scene.SceneGraph
Imports BradeZo.BradeZo.Core.Viewport.Gizmos
Imports BradeZo.BradeZo.Utils.Math

Namespace Core.Viewport.Controls
    ''' <summary>
    ''' Controller for 3D transform workflows. 
    ''' Handles mouse drags for translation, rotation and scale behavior.
    ''' </summary>
    Public Class TransformInteractionController
        ''' <summary>
        ''' Supplies the camera position, basis, field of view and viewport size for every
        ''' screen-to-ray conversion.
        ''' </summary>
        Private ReadOnly _cam As ICameraContext
        Private _useLocalAxes As Boolean = False
        ''' <summary>
        ''' GetInteractionAxis and InvertAllAxes read this as _invertAxes, which is this
        ''' auto-property's backing field because VB names are case-insensitive. When True it
        ''' negates every interaction axis and overrides the per-axis flags.
        ''' </summary>
        Public Property InvertAxes As Boolean = False
        ''' <summary>
        ''' UpdateDrag reads this through its backing field _gizmoMode to pick translate, rotate or
        ''' scale, and it may change between updates.
        ''' </summary>
        Public Property GizmoMode As TransformGizmo.GizmoMode = TransformGizmo.GizmoMode.Translate
        ''' <summary>
        ''' -1 means no handle, 0-2 are the X, Y and Z axes, and 3-5 are the planes. The code reads
        ''' it as _activeAxis, so it must be set before BeginDrag, and EndDrag sets it back to -1.
        ''' </summary>
        Public Property ActiveAxis As Integer = -1

        ''' <summary>
        ''' Holds the diagnostic from the latest TrySetMatrix attempt, written through the backing
        ''' field _LastDiagnostic. BeginDrag and UpdateDrag clear it first, so it stays Nothing
        ''' after a translate update or any update that makes no matrix attempt.
        ''' </summary>
        Public ReadOnly Property LastDiagnostic As String

        ' Current target for drag
        Private _targetNode As SceneNode
        ''' <summary>
        ''' Scale measures dx from _dragStartMouse, while _lastMouse holds the previous update's
        ''' point for the rotation fallback.
        ''' </summary>
        Private _dragStartMouse As Point
        Private _lastMouse As Point
        ''' <summary>
        ''' Translation adds its offset to _dragStartPos, and the scale mode's dx = 0 branch writes
        ''' all three start values back.
        ''' </summary>
        Private _dragStartPos As Vector3
        Private _dragStartRot As Vector3
        Private _dragStartScale As Vector3
        ''' <summary>
        ''' Built from the start Euler angles with Y as yaw, X as pitch and Z as roll.
        ''' _dragAccumQuat starts equal to it, and TryApplyWorldMatrix replaces it with the node's
        ''' Orientation after each accepted matrix.
        ''' </summary>
        Private _dragStartQuat As Quaternion
        Private _dragAccumQuat As Quaternion

        ' Parent transform bounds
        Private _parentWorld As Matrix4x4 = Matrix4x4.Identity
        ''' <summary>
        ''' Maps world-space results back into the node's parent space. BeginDrag fills it with
        ''' Matrix4x4.Invert and throws when that fails.
        ''' </summary>
        Private _parentInverse As Matrix4x4 = Matrix4x4.Identity

        ' Transform specific
        Private _worldPivot As Vector3
        ''' <summary>
        ''' Holds the node's world matrix at drag start. Scale always rebuilds from it rather than
        ''' from the current matrix, so scale steps do not compound.
        ''' </summary>
        Private _worldStart As Matrix4x4
        ''' <summary>
        ''' Rotate-mode state: the unit direction from the pivot to the last plane hit, which counts
        ''' only while _hasLastTangent is True.
        ''' </summary>
        Private _hasLastTangent As Boolean
        Private _lastTangent As Vector3

        ' Translation constraints
        Private _axisDirStart As Vector3
        ''' <summary>
        ''' For single-axis translation, the line passes through the world pivot, and
        ''' _axisParamStart is where the start mouse ray came closest to it.
        ''' </summary>
        Private _axisLinePoint As Vector3
        Private _axisParamStart As Single

        ''' <summary>
        ''' For plane translation, the plane passes through the pivot with this unit normal, and
        ''' _planeHitStart is the world point where the start ray hit it.
        ''' </summary>
        Private _planeNormal As Vector3
        Private _planeHitStart As Vector3

        Public Sub New(cam As ICameraContext)
            If cam Is Nothing Then Throw New ArgumentNullException(NameOf(cam))
            _cam = cam
        End Sub

        ''' <summary>
        ''' Setting True throws NotSupportedException and leaves the field unchanged, while False is
        ''' stored as given.
        ''' </summary>
        Public Property UseLocalAxes As Boolean
            Get
                Return _useLocalAxes
            End Get
            Set(value As Boolean)
                If value Then Throw New NotSupportedException("Local gizmo axes are not implemented in the renderer yet.")
                _useLocalAxes = value
            End Set
        End Property

        ''' <summary>
        ''' Gets whether the controller is currently manipulating an axis/handle.
        ''' </summary>
        Public ReadOnly Property IsDragging As Boolean
            Get
                ' True only after BeginDrag was given a node and before the next EndDrag, and only
                ' while ActiveAxis is not negative.
                Return _targetNode IsNot Nothing AndAlso _activeAxis >= 0
            End Get
        End Property

        ''' <summary>
        ''' Starts a drag manipulation from a specific gizmo axis.
        ''' </summary>
        Public Sub BeginDrag(node As SceneNode, startMouse As Point, Optional parentWorld As Matrix4x4? = Nothing)
            ' Each drag starts with no diagnostic.
            _LastDiagnostic = Nothing
            _parentWorld = If(parentWorld, Matrix4x4.Identity)
            ' The parent check runs before _targetNode is replaced, so a rejected parent leaves
            ' the earlier target in place.
            If Not SceneCompiler.MatrixFinite(_parentWorld) OrElse Not Matrix4x4.Invert(_parentWorld, _parentInverse) Then
                Throw New ArgumentException("The parent transform must be finite and invertible.")
            End If
            _targetNode = node
            _dragStartMouse = startMouse
            _lastMouse = startMouse

            ' A Nothing node is accepted: the target becomes Nothing, IsDragging is False and
            ' every UpdateDrag returns False.
            If node IsNot Nothing Then
                _dragStartPos = node.Transform.Position
                _dragStartRot = node.Transform.RotationEulerDegrees
                _dragStartScale = node.Transform.Scale
                ' System.Numerics multiplies row vectors, so local times parent gives the world
                ' matrix. The local pivot transformed by it becomes the world pivot that every
                ' mode rotates or scales about.
                _worldStart = node.Transform.ToMatrix() * _parentWorld
                _worldPivot = Vector3.Transform(node.Transform.Pivot, _worldStart)

                Dim yaw = TransformUtils.DegreesToRadians(_dragStartRot.Y)
                Dim pitch = TransformUtils.DegreesToRadians(_dragStartRot.X)
                Dim roll = TransformUtils.DegreesToRadians(_dragStartRot.Z)
                _dragStartQuat = Quaternion.CreateFromYawPitchRoll(yaw, pitch, roll)
                _dragAccumQuat = _dragStartQuat
                ' Reset before InitializeAxisArcball, which sets the tangent again only if the
                ' start ray hits the rotation plane away from the pivot. Otherwise the first
                ' rotate update seeds it.
                _hasLastTangent = False

                ' Initialize constraint math based on mode
                InitializeAxisArcball(startMouse)

                ' Handles plane handles. If the start ray misses the plane, the pivot stands in as
                ' the start hit, so later deltas are measured from the pivot.
                If IsPlaneIndex(_activeAxis) Then
                    _planeNormal = GetPlaneWorldNormal(_activeAxis)
                    If _planeNormal.LengthSquared() > 0.0F Then _planeNormal = Vector3.Normalize(_planeNormal)

                    Dim rayOrigin, rayDir As Vector3
                    If Not ScreenPointToRay(startMouse, rayOrigin, rayDir) OrElse Not IntersectRayWithPlane(rayOrigin, rayDir, _worldPivot, _planeNormal, _planeHitStart) Then
                        _planeHitStart = _worldPivot
                    End If
                Else
                    ' Handles axis handles. The line is measured along the raw axis, but the
                    ' movement uses _axisDirStart, which GetInteractionAxis may negate; with
                    ' InvertX set, dragging 2 units toward +X moves the node 2 units toward -X.
                    _axisLinePoint = _worldPivot
                    _axisDirStart = GetInteractionAxis(_activeAxis)
                    If _axisDirStart.LengthSquared() > 0.0F Then _axisDirStart = Vector3.Normalize(_axisDirStart)

                    Dim paramStart As Single
                    ' If no closest point can be found, the start parameter is 0, which is the
                    ' pivot itself.
                    If TryGetAxisParamFromMouse(startMouse, _axisLinePoint, GetAxisVector(_activeAxis), paramStart) Then
                        _axisParamStart = paramStart
                    Else
                        _axisParamStart = 0.0F
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' Applies a drag delta continuously and interactively to the targeted SceneNode.
        ''' </summary>
        Public Function UpdateDrag(currentMouse As Point) As Boolean
            _LastDiagnostic = Nothing
            ' A missing node or any index outside 0-5 changes nothing.
            If _targetNode Is Nothing OrElse _activeAxis < 0 OrElse _activeAxis > 5 Then Return False

            ' previousMouse keeps the previous point for the rotation fallback. From here on, _lastMouse
            ' holds currentMouse.
            Dim previousMouse = _lastMouse
            _lastMouse = currentMouse

            Select Case _gizmoMode
                Case TransformGizmo.GizmoMode.Translate

                    If IsPlaneIndex(_activeAxis) Then
                        Dim rayOrigin, rayDir, hit As Vector3
                        If Not ScreenPointToRay(currentMouse, rayOrigin, rayDir) Then Return False
                        ' Returns False and leaves the node where the last update put it when the
                        ' ray misses the plane or hits it behind the camera.
                        If Not IntersectRayWithPlane(rayOrigin, rayDir, _worldPivot, _planeNormal, hit) Then Return False

                        ' The delta is taken from the start hit, not the previous frame, so the
                        ' position is absolute: a hit 3 units right of the start hit sets Position
                        ' to the start position plus those 3 world units mapped through
                        ' _parentInverse. TransformNormal drops the inverse's translation, since a
                        ' displacement must not be shifted.
                        Dim deltaWorldP = hit - _planeHitStart
                        _targetNode.Transform.Position = _dragStartPos + Vector3.TransformNormal(deltaWorldP, _parentInverse)
                        Return True
                    Else
                        Dim paramCurrent As Single
                        If Not TryGetAxisParamFromMouse(currentMouse, _axisLinePoint, GetAxisVector(_activeAxis), paramCurrent) Then Return False

                        ' Example: if the start ray met the axis at parameter 1.5 and the current
                        ' one at 4.0, the node moves 2.5 world units along _axisDirStart from its
                        ' start position.
                        Dim pDelta = paramCurrent - _axisParamStart
                        Dim deltaWorld = _axisDirStart * pDelta
                        _targetNode.Transform.Position = _dragStartPos + Vector3.TransformNormal(deltaWorld, _parentInverse)
                        Return True
                    End If

                Case TransformGizmo.GizmoMode.Rotate
                    ' Compute rotation delta by casting a ray through the current mouse position
                    ' onto the rotation plane (defined by the active axis at the pivot). This provides
                    ' a perspective-correct, tangent-based angular delta.
                    Dim rayOrigin, rayDir As Vector3
                    Dim axisUnitLocal = AxisIndexToUnit(_activeAxis)
                    Dim axisVec As Vector3 = GetAxisVector(_activeAxis)
                    ' A zero vector, as for plane indices 3-5, is left as it is.
                    If axisVec.LengthSquared() > 0.0F Then axisVec = Vector3.Normalize(axisVec)

                    ' The mouse position is projected onto the rotation plane to find an absolute tangent.
                    ' We then cross-product the previous tangent with this new tangent to determine
                    ' the exact angular delta.

                    If Not ScreenPointToRay(_lastMouse, rayOrigin, rayDir) Then Return False
                    Dim planeOrigin = _worldPivot
                    Dim rayHit As Vector3 = Vector3.Zero
                    Dim appliedCurrent As Boolean = False
                    ' The rotation plane passes through the world pivot, perpendicular to the
                    ' axis.
                    If IntersectRayWithPlane(rayOrigin, rayDir, planeOrigin, axisVec, rayHit) Then
                        Dim tangentCurrent = rayHit - planeOrigin
                        If tangentCurrent.LengthSquared() > 0.0F Then
                            tangentCurrent = Vector3.Normalize(tangentCurrent)

                            If Not _hasLastTangent Then
                                ' First frame; initialize base on the first valid angular intersection.
                                _lastTangent = tangentCurrent
                                _hasLastTangent = True
                            End If

                            ' Calculate the signed angle between the cached tangent and the current tangent 
                            ' relative to the rotation plane's normal.
                            Dim cross = Vector3.Cross(_lastTangent, tangentCurrent)
                            ' With both tangents of unit length, a quarter turn gives sin 1 and
                            ' cos 0, so Atan2 returns +pi/2. Results always lie in (-pi, pi], so
                            ' each step takes the short way round.
                            Dim sinTheta = Vector3.Dot(axisVec, cross)
                            Dim cosTheta = Vector3.Dot(_lastTangent, tangentCurrent)
                            Dim delta = CSng(Math.Atan2(sinTheta, cosTheta))

                            ' Steps below 1e-6 radians are not applied, but the tangent still
                            ' moves on.
                            If Math.Abs(delta) > 0.000001F Then
                                appliedCurrent = ApplyWorldRotation(axisVec, delta)
                            End If
                            ' The tangent advances even when ApplyWorldRotation refuses the
                            ' matrix, so a refused step is dropped rather than added to the next
                            ' one.
                            _lastTangent = tangentCurrent
                        End If
                    Else
                        ' Fallback for orthographic cameras / parallel rays (where raycasting
                        ' fails). Runs only when the ray missed the rotation plane, so a turn the
                        ' plane gives, or refuses, is not turned again here. At 0.01 rad per
                        ' pixel, 50 px of horizontal motion turns 0.5 rad.
                        Dim dx = CSng(currentMouse.X - previousMouse.X)
                        Dim sensitivity = 0.01F
                        Dim delta = dx * sensitivity
                        If Math.Abs(delta) > 0.000001F Then
                            appliedCurrent = ApplyWorldRotation(axisVec, delta)
                        End If
                    End If

                    ' True only when a rotation was applied this update; a frame that only seeded
                    ' the tangent returns False.
                    Return appliedCurrent

                Case TransformGizmo.GizmoMode.Scale
                    ' Screen-space dx drives scale: positive dx -> shrink, negative -> grow
                    Dim dx = CSng(currentMouse.X - _dragStartMouse.X)
                    ' dx is measured from the drag start, so returning to the start column
                    ' restores the start values, and the return value says whether that undid
                    ' anything.
                    If dx = 0.0F Then
                        ' Restore start transform (Position, Scale, Rotation) if unchanged
                        Dim changed = _targetNode.Transform.Position <> _dragStartPos OrElse _targetNode.Transform.Scale <> _dragStartScale OrElse _targetNode.Transform.RotationEulerDegrees <> _dragStartRot
                        _targetNode.Transform.Position = _dragStartPos
                        _targetNode.Transform.Scale = _dragStartScale
                        _targetNode.Transform.RotationEulerDegrees = _dragStartRot
                        Return changed
                    End If

                    Dim sensitivity = 0.005F
                    ' Examples: dx = 100 gives 0.5, dx = -100 gives 1.5, and 198 px or more gives
                    ' the 0.01 floor.
                    Dim scaleDelta = 1.0F - (dx * sensitivity)
                    ' Prevent negative scale
                    If scaleDelta < 0.01F Then scaleDelta = 0.01F

                    Dim sv = Vector3.One
                    ' Only axes 0-2 pick a component. Plane indices leave sv at one, so the node
                    ' is set back to its start world matrix.
                    Select Case _activeAxis
                        Case 0 : sv.X = scaleDelta : Exit Select
                        Case 1 : sv.Y = scaleDelta : Exit Select
                        Case 2 : sv.Z = scaleDelta : Exit Select
                    End Select
                    ' Scales along world axes about the world pivot: after the start world matrix,
                    ' it moves the pivot to the origin, scales, then moves it back.
                    Dim newWorld = _worldStart * Matrix4x4.CreateTranslation(-_worldPivot) * Matrix4x4.CreateScale(sv) * Matrix4x4.CreateTranslation(_worldPivot)
                    Return TryApplyWorldMatrix(newWorld)
            End Select

            ' Reached when GizmoMode matches none of the cases.
            Return False
        End Function

        ''' <summary>
        ''' Clears the drag state; ActiveAxis must be set again before the next BeginDrag.
        ''' </summary>
        Public Sub EndDrag()
            _targetNode = Nothing
            _activeAxis = -1
            _hasLastTangent = False
        End Sub

        ''' <summary>
        ''' Rotates the targeted SceneNode continuously around a world axis by 'angle'.
        ''' </summary>
        Private Function ApplyWorldRotation(axis As Vector3, angle As Single) As Boolean
            ' Unlike scale, rotation starts from the node's current matrix, so each call adds to
            ' the rotation already applied in this drag. The pivot stays the one fixed at
            ' BeginDrag.
            Dim rotMat = Matrix4x4.CreateFromAxisAngle(axis, angle)
            Dim currentWorld = _targetNode.Transform.ToMatrix() * _parentWorld
            Return TryApplyWorldMatrix(currentWorld * Matrix4x4.CreateTranslation(-_worldPivot) * rotMat * Matrix4x4.CreateTranslation(_worldPivot))
        End Function

        Private Function TryApplyWorldMatrix(world As Matrix4x4) As Boolean
            Dim diagnostic As String = Nothing
            ' The world matrix is brought back into parent space before TrySetMatrix. The node
            ' decides whether to accept it, and its diagnostic is stored either way.
            Dim applied = _targetNode.Transform.TrySetMatrix(world * _parentInverse, diagnostic, False)
            _LastDiagnostic = diagnostic
            If applied Then _dragAccumQuat = _targetNode.Transform.Orientation
            Return applied
        End Function

        ''' <summary>
        ''' Translates an axis index to its unit vector representation.
        ''' </summary>
        Private Function AxisIndexToUnit(axis As Integer) As Vector3
            ' Indices 0-2 give X, Y and Z. Every other index, including the plane handles, gives
            ' the zero vector, which callers test with LengthSquared before normalizing.
            Select Case axis
                Case 0 : Return New Vector3(1, 0, 0)
                Case 1 : Return New Vector3(0, 1, 0)
                Case 2 : Return New Vector3(0, 0, 1)
                Case Else : Return Vector3.Zero
            End Select
        End Function

        ''' <summary>
        ''' Looks up the active axis's world vector based on local/global preference.
        ''' </summary>
        Private Function GetAxisVector(axis As Integer) As Vector3
            ' With _useLocalAxes False, as the setter keeps it, the result is the plain world unit
            ' axis.
            If _targetNode IsNot Nothing AndAlso _useLocalAxes Then
                ' retrieve local axis relative to current orientation
                Return Vector3.Normalize(Vector3.TransformNormal(AxisIndexToUnit(axis), _targetNode.Transform.ToMatrix() * _parentWorld))
            Else
                Return AxisIndexToUnit(axis)
            End If
        End Function

        ''' <summary>
        ''' Utility hook for external UIs to set invert flags programmatically.
        ''' </summary>
        Public Sub SetAxisInvert(invertX As Boolean, invertY As Boolean, invertZ As Boolean)
            ' Only stores the flags; GetInteractionAxis reads them unless InvertAxes is True.
            Me._invertX = invertX
            Me._invertY = invertY
            Me._invertZ = invertZ
        End Sub

        ' Per-axis invert and global invert toggles
        Private _invertX As Boolean = False
        Private _invertY As Boolean = False
        Private _invertZ As Boolean = False
        Private _globalInvert As Boolean = False

        Public ReadOnly Property InvertX As Boolean
            Get
                Return _invertX
            End Get
        End Property
        Public ReadOnly Property InvertY As Boolean
            Get
                Return _invertY
            End Get
        End Property
        Public ReadOnly Property InvertZ As Boolean
            Get
                Return _invertZ
            End Get
        End Property
        ''' <summary>
        ''' Returns the InvertAxes property's value through its backing field.
        ''' </summary>
        Public ReadOnly Property InvertAllAxes As Boolean
            Get
                Return _invertAxes
            End Get
        End Property

        Public Property GlobalInvert As Boolean
            Get
                Return _globalInvert
            End Get
            Set(value As Boolean)
                _globalInvert = value
            End Set
        End Property

        ''' <summary>
        ''' Returns the axis vector after applying inversion flags (global, legacy, and per-axis).
        ''' If no inversion flags are set, returns the raw axis vector.
        ''' </summary>
        Private Function GetInteractionAxis(axis As Integer) As Vector3
            Dim v = GetAxisVector(axis)
            ' Global inversion is applied first
            If _globalInvert Then v = -v
            ' GlobalInvert and InvertAxes each negate the axis, so with both True it ends up
            ' unflipped. InvertX, InvertY and InvertZ count only when InvertAxes is False, and
            ' only for indices 0-2.
            If _invertAxes Then
                v = -v
            Else

                Select Case axis
                    Case 0
                        If _invertX Then v = -v
                    Case 1
                        If _invertY Then v = -v
                    Case 2
                        If _invertZ Then v = -v
                End Select
            End If

            Return v
        End Function

        ''' <summary>
        ''' Gives the world size of one pixel at a given distance for a vertical field of view, with
        ''' the constant converting degrees to radians. For 90 degrees, depth 10 and a 1000 px
        ''' viewport: 2 * 10 * tan 45 / 1000 = 0.02.
        ''' </summary>
        Private Function WorldUnitsPerPixelAt(depth As Single) As Single
            Dim fovRad = _cam.GetFovDegrees() * 0.017453292F
            Dim viewH = Math.Max(1.0F, _cam.GetViewportHeight())
            Return CSng(2.0F * depth * Math.Tan(fovRad / 2.0F) / viewH)
        End Function

        ''' <summary>
        ''' Calculates a ray in world space from a 2D screen space point.
        ''' </summary>
        Private Function ScreenPointToRay(pt As Point, ByRef origin As Vector3, ByRef direction As Vector3) As Boolean
            ' Width and height are clamped to at least 1, so the divisions below cannot divide by
            ' zero.
            Dim w = Math.Max(1.0F, _cam.GetViewportWidth())
            Dim h = Math.Max(1.0F, _cam.GetViewportHeight())

            Dim f, r, u As Vector3
            ' Fills the camera's forward, right and up vectors by reference.
            _cam.GetCameraBasis(f, r, u)

            origin = _cam.GetCameraPosition()

            ' Screen to normalized device coordinates
            Dim ndcX = CSng(2.0 * pt.X / w - 1.0)
            ' Screen y grows downward, so it is flipped: the top row maps to +1 and the bottom to
            ' -1, while the left edge maps to x = -1 and the right edge to +1.
            Dim ndcY = CSng(1.0 - 2.0 * pt.Y / h)

            ' Projection params
            Dim aspect = If(h > 0.0F, w / h, 1.0F)
            Dim tanHalfFov = CSng(Math.Tan(_cam.GetFovDegrees() * Math.PI / 360.0))
            ' Uses a pinhole model with a vertical field of view. At the centre both NDC values
            ' are 0 and the ray is the forward vector; at the right edge of a 60-degree, 16:9 view
            ' the right offset is about 0.577 * 1.78 = 1.03 before normalizing. The function
            ' always returns True, so callers' failure branches depend on the intersection tests.
            direction = Vector3.Normalize(f + r * (ndcX * tanHalfFov * aspect) + u * (ndcY * tanHalfFov))
            Return True
        End Function

        Private Function IntersectRayWithPlane(rayOrigin As Vector3, rayDir As Vector3, planePoint As Vector3, planeNormal As Vector3, ByRef hit As Vector3) As Boolean
            ' Solves for t where rayOrigin + t * rayDir lies on the plane: t = ((planePoint -
            ' rayOrigin) . n) / (n . rayDir). From (0,0,10) looking along (0,0,-1) at the plane z
            ' = 0 with normal (0,0,1), t = -10 / -1 = 10 and the hit is the origin.
            Dim denom = Vector3.Dot(planeNormal, rayDir)
            ' A ray nearly parallel to the plane gives no hit.
            If Math.Abs(denom) < 0.000001F Then Return False
            Dim t = Vector3.Dot(planePoint - rayOrigin, planeNormal) * (1.0F / denom)
            ' Hits behind the ray origin are rejected.
            If t < 0.0F Then Return False
            hit = rayOrigin + rayDir * t
            Return True
        End Function

        ''' <summary>
        ''' Seeds the rotation tangent at drag start so the first rotate update measures from where
        ''' the mouse went down. It runs for every mode and leaves _hasLastTangent False when the
        ''' ray misses the plane or lands exactly on the pivot.
        ''' </summary>
        Private Sub InitializeAxisArcball(startPt As Point)
            If _targetNode Is Nothing OrElse _activeAxis < 0 Then Return
            Dim axisLocal = AxisIndexToUnit(_activeAxis)
            Dim axisVec = GetAxisVector(_activeAxis)
            If axisVec.LengthSquared() > 0.0F Then axisVec = Vector3.Normalize(axisVec)

            Dim rayOrigin, rayDir As Vector3
            If ScreenPointToRay(startPt, rayOrigin, rayDir) Then
                Dim pPivot = _worldPivot
                Dim hit As Vector3
                If IntersectRayWithPlane(rayOrigin, rayDir, pPivot, axisVec, hit) Then
                    Dim startTangent = hit - pPivot
                    If startTangent.LengthSquared() > 0.0F Then
                        _lastTangent = Vector3.Normalize(startTangent)
                        _hasLastTangent = True
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' Finds the closest points between the mouse ray and the infinite axis line through
        ''' axisPt; vParam is the signed distance along the normalized axis from axisPt. With both
        ''' directions of unit length, a = c = 1 and denom = 1 - b^2, the squared sine of the angle
        ''' between them. Example: for axis X through the origin and a ray from (3,0,10) along
        ''' (0,0,-1), b = 0, d = -10 and e = 3, so vParam = 3.
        ''' </summary>
        Private Function TryGetAxisParamFromMouse(pt As Point, axisPt As Vector3, axisDir As Vector3, ByRef vParam As Single) As Boolean
            Dim rayOrigin, rayDir As Vector3
            If Not ScreenPointToRay(pt, rayOrigin, rayDir) Then Return False
            If rayDir.LengthSquared() = 0.0F OrElse axisDir.LengthSquared() = 0.0F Then Return False
            rayDir = Vector3.Normalize(rayDir)
            Dim axisDirNorm = Vector3.Normalize(axisDir)
            Dim w = rayOrigin - axisPt
            Dim a = Vector3.Dot(rayDir, rayDir)
            Dim b = Vector3.Dot(rayDir, axisDirNorm)
            Dim c = Vector3.Dot(axisDirNorm, axisDirNorm)
            Dim d = Vector3.Dot(rayDir, w)
            Dim e = Vector3.Dot(axisDirNorm, w)
            Dim denom = a * c - b * b
            ' When the ray and axis are nearly parallel, it falls back to projecting the ray
            ' origin onto the axis.
            If Math.Abs(denom) < 0.000001F Then
                vParam = e
                Return True
            End If
            Dim vVal = (b * e - c * d) / denom
            Dim tVal = (a * e - b * d) / denom
            vParam = tVal
            Return True
        End Function

        ''' <summary>
        ''' Indices 3, 4 and 5 are plane handles.
        ''' </summary>
        Private Function IsPlaneIndex(idx As Integer) As Boolean
            Return idx >= 3 AndAlso idx <= 5
        End Function

        ''' <summary>
        ''' Plane 3 has normal Z (the XY plane), 4 has normal X (the YZ plane) and 5 has normal Y
        ''' (the XZ plane).
        ''' </summary>
        Private Function GetPlaneBaseNormal(idx As Integer) As Vector3
            Select Case idx
                Case 3 : Return New Vector3(0, 0, 1)
                Case 4 : Return New Vector3(1, 0, 0)
                Case 5 : Return New Vector3(0, 1, 0)
                Case Else : Return Vector3.Zero
            End Select
        End Function

        Private Function GetPlaneWorldNormal(idx As Integer) As Vector3
            Dim n = GetPlaneBaseNormal(idx)
            If _useLocalAxes Then
                ' Normals go through the inverse transpose so they stay perpendicular to the plane
                ' under non-uniform scale.
                Return Vector3.Normalize(Vector3.TransformNormal(n, Matrix4x4.Transpose(_parentInverse)))
            End If
            Return n
        End Function

    End Class
End Namespace
