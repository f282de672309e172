Imports System.Numerics

Namespace Core.Scene.SceneGraph
    ''' <summary>
    ''' Polygon mesh entry in the scene.
    ''' </summary>
    Public Structure SceneMesh
        Public Id As Guid
        Public Source As String
        Public World As Matrix4x4
        ''' <summary>
        ''' The arrays are references, so copying a SceneMesh shares JointDeltas and Materials
        ''' rather than duplicating them.
        ''' </summary>
        Public JointDeltas As Matrix4x4()
        Public Materials As SurfaceMaterial()
        Public SmoothAngle As Single
    End Structure
End Namespace
