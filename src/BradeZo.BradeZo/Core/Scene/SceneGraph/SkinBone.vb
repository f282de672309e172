Imports System.Numerics
Imports System.Runtime.InteropServices

Namespace Core.Scene.SceneGraph
    ''' <summary>
    ''' A single bone of an armature.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Public Structure SkinBone
        ''' <summary>
        ''' Sequential layout fixes the fields in declaration order. Reordering or inserting a field
        ''' shifts every later field's position in memory.
        ''' </summary>
        Public Head As Vector3
        Public Tail As Vector3
        Public ToRest As Matrix4x4
        Public Parent As Integer    ' -1 for root
        Public Plane As Vector3
        Public Real As Quaternion
        Public Dual As Quaternion
        Public Rigid As Boolean
        Public RestHead As Vector3  ' Original Head in rest/bind pose
        Public RestTail As Vector3  ' Original Tail in rest/bind pose
        Public RestPlane As Vector3  ' Original Plane in rest/bind pose
    End Structure
End Namespace
