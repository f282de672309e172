' Folds a list of child fields into one distance, one bounding box and one transform target. The
' distance is built left to right. The first child's value starts the fold, and each later child
' is combined using its own BooleanMode and SmoothingRadius if it is an SdfKitAdapter, or as a
' plain union with zero radius otherwise, so list order decides the result.
Imports System.Numerics
Imports BradeZo.BradeZo.Core.SDF.Evaluation
Imports BradeZo.BradeZo.Core.SDF.SdfKitIntegration
Imports BradeZo.BradeZo.Core.Scene.SceneGraph

Namespace Core.SDF.Operations
''' <summary>
''' Container that combines several primitive SDF instances into one field,
''' using each adapter's boolean mode and smoothing radius.
''' </summary>
Public Class GpuMultiPrimitive
    Implements ISdf

    Private ReadOnly _primitives As List(Of ISdf)

    Public Sub New(primitives As List(Of ISdf))
        ' A Nothing list becomes an empty one; a supplied list is kept by reference, so the
        ' caller's later edits to it show up here.
        _primitives = If(primitives, New List(Of ISdf)())
    End Sub

    Public ReadOnly Property Primitives As List(Of ISdf)
        Get
            Return _primitives
        End Get
    End Property

    Public Function GetDistance(point As Vector3) As Single Implements ISdf.GetDistance
        ' With no children, every point is infinitely far away.
        If _primitives.Count = 0 Then Return Single.PositiveInfinity
        Dim value = _primitives(0).GetDistance(point)
        For index = 1 To _primitives.Count - 1
            Dim primitive = _primitives(index)
            Dim adapter = TryCast(primitive, SdfKitAdapter)
            ' The first child's own mode is never read; for a list [A, B] where B has mode
            ' Subtract, this computes Combine(dA, dB, Subtract, radius of B, ...).
            value = FieldMath.Combine(
                value,
                primitive.GetDistance(point),
                If(adapter Is Nothing, SceneNode.BooleanMode.Union, adapter.BooleanMode),
                If(adapter Is Nothing, 0.0F, adapter.SmoothingRadius),
                SceneNode.BlendShape.Smooth,
                4,
                0.0F)
        Next

        Return value
    End Function

    Public Function GetBounds() As Utils.Math.BoundingBox Implements ISdf.GetBounds
        ' With no children, the result is a zero-size box at the origin.
        If _primitives.Count = 0 Then Return New Utils.Math.BoundingBox(Vector3.Zero, Vector3.Zero)

        Dim bounds = _primitives(0).GetBounds()
        For index = 1 To _primitives.Count - 1
            bounds = Utils.Math.BoundingBox.Union(bounds, _primitives(index).GetBounds())
        Next

        Return bounds
    End Function

    Public Sub Transform(transformation As Matrix4x4) Implements ISdf.Transform
        For Each primitive In _primitives
            ' Every child receives the same matrix, so the group moves as one.
            primitive.Transform(transformation)
        Next
    End Sub

    Public Function Clone() As ISdf Implements ISdf.Clone
        Dim cloned As New List(Of ISdf)(_primitives.Count)
        For Each primitive In _primitives
            ' The copy gets a new list of cloned children rather than the original list.
            cloned.Add(primitive.Clone())
        Next

        Return New GpuMultiPrimitive(cloned)
    End Function

End Class
End Namespace
