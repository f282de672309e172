' Sequential-layout value type grouping three vectors, two singles, an integer and a
' SurfaceSample, in declaration order.
Imports System.Numerics
Imports System.Runtime.InteropServices

Namespace Core.SDF.Evaluation
    <StructLayout(LayoutKind.Sequential)>
    Friend Structure DomainFrame
        Public Outer As Vector3
        Public Local As Vector3
        Public Plain As Vector3
        Public Factor As Single
        Public Slack As Single
        Public Choice As Integer
        Public Best As SurfaceSample
    End Structure
End Namespace
