' Supplies camera state: basis vectors through ByRef arguments, position, field of view in degrees
' and viewport size.
Imports System.Numerics

Namespace Core.Viewport.Controls
    Public Interface ICameraContext
        Sub GetCameraBasis(ByRef forward As Vector3, ByRef right As Vector3, ByRef up As Vector3)
        Function GetCameraPosition() As Vector3
        Function GetFovDegrees() As Single
        Function GetViewportWidth() As Single
        Function GetViewportHeight() As Single
    End Interface
End Namespace
