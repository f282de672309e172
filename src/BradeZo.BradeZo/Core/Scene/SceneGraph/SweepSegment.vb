Imports System.Numerics
Imports System.Runtime.InteropServices

Namespace Core.Scene.SceneGraph
    ''' <summary>
    ''' Data of one segment of a sweep.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Public Structure SweepSegment
        ''' <summary>
        ''' Sequential layout fixes the field order in memory. The Single and Integer fields follow
        ''' the Vector3 fields, so reordering or inserting any field shifts every later offset in
        ''' the struct.
        ''' </summary>
        Public Start As Vector3
        Public Tangent As Vector3
        Public Normal As Vector3
        Public StartPlane As Vector3  ' plane at segment start
        Public EndPlane As Vector3    ' plane at segment end
        Public StartDirection As Vector3
        Public EndDirection As Vector3
        Public Length As Single
        Public BoundRadius As Single
        Public ProfileRadius As Single
        Public StartScale As Single  ' scale at segment start
        Public EndScale As Single    ' scale at segment end
        Public DistanceCorrection As Single
        Public StartCorrection As Single
        Public EndCorrection As Single
        Public FromSection As Integer
        Public ToSection As Integer
        Public StartBlend As Single
        Public EndBlend As Single
        Public StartTwist As Single
        Public EndTwist As Single
    End Structure
End Namespace
