Imports System.Numerics

Namespace Core.Scene.SceneGraph

''' <summary>
''' A static bvh split at the median of triangle centroids with up to four triangles per leaf. The structure of indices and axis aligned boxes per node 
''' is immutable; a deforming mesh refits only the boxes.
''' </summary>
Public NotInheritable Class MeshBvh
    ''' <summary>
    ''' A node holding more triangles than this is split. Halves are count \ 2 and the rest, so
    ''' every inner node has two non-empty children.
    ''' </summary>
    Public Const MostPerLeaf As Integer = 4

    ' A leaf has Count > 0 and owns Order(First) to Order(First + Count - 1); an inner node's left child follows it,
    ' Right is its right child, and Skip is the next node after its subtree.
    Public Structure BvhNode
        Public Low As Vector3
        Public High As Vector3
        Public Skip As Integer
        Public First As Integer
        Public Count As Integer
        Public Right As Integer
    End Structure

    ''' <summary>
    ''' Nodes are stored in depth-first preorder with the root at 0, and a left child always sits
    ''' right after its parent.
    ''' </summary>
    Private ReadOnly _nodes As New List(Of BvhNode)()

    ''' <summary>Gets the triangle indices in tree order.</summary>
    Public ReadOnly Property Order As Integer()

    ''' <summary>Gets the flat node hierarchy.</summary>
    Public ReadOnly Property Nodes As System.Collections.Generic.IReadOnlyList(Of BvhNode)
        Get
            Return _nodes
        End Get
    End Property

    ''' <summary>
    ''' Builds the hierarchy over the given triangles.
    ''' </summary>
    Public Sub New(ByVal positions As Vector3(), ByVal triangles As Integer())
        Dim faces As Integer = triangles.Length \ 3
        ' Order starts as the identity, and Build permutes it so each leaf owns a contiguous run.
        Order = Enumerable.Range(0, faces).ToArray()
        Dim centers = New Vector3(faces - 1) {}
        For triangle = 0 To faces - 1
            centers(triangle) = (positions(triangles(3 * triangle)) + positions(triangles(3 * triangle + 1)) + positions(triangles(3 * triangle + 2))) / 3.0F
        Next
        ' An empty mesh builds no nodes, and Trace then returns positive infinity.
        If faces > 0 Then Build(0, faces, centers)

        ' Build leaves every box empty; this first fit stores the rest-pose boxes.
        Dim refitted = Fitted(positions, triangles)
        For node = 0 To refitted.Length - 1
            _nodes(node) = refitted(node)
        Next
    End Sub

    '''<summary>Build the mesh recursive via binary splitting.</summary>
    Private Function Build(first As Integer, count As Integer, centres As Vector3()) As Integer
        Dim index = _nodes.Count
        ' The slot is reserved before the children are built, so the parent precedes its whole
        ' subtree.
        _nodes.Add(New BvhNode())

        If count <= MostPerLeaf Then
            _nodes(index) = New BvhNode() With {
                .First = first, .Count = count, .Skip = index + 1, .Right = -1
            }
            Return index
        End If

        Dim low As New Vector3(Single.MaxValue)
        Dim high As New Vector3(Single.MinValue)
        For triangle = first To first + count - 1
            low = Vector3.Min(low, centres(Order(triangle)))
            high = Vector3.Max(high, centres(Order(triangle)))
        Next
        Dim extent = high - low
        ' The split uses the axis with the widest centroid spread, and ties prefer X, then Y.
        Dim axis = If(extent.X >= extent.Y AndAlso extent.X >= extent.Z, 0, If(extent.Y >= extent.Z, 1, 2))

        ' The triangle centre on the split axis.
        Dim projection = Function(triangle As Integer) If(axis = 0, centres(triangle).X, If(axis = 1, centres(triangle).Y, centres(triangle).Z))
        Array.Sort(Order, first, count, Comparer(Of Integer).Create(Function(a, b) projection(a).CompareTo(projection(b))))
        ' This is a median split. For example, 9 triangles give 4 on the left and 5 on the right.
        ' Count is at least 5 here, so each side gets at least 2.
        Dim half = count \ 2 'sort so center split half is at the half way

        Build(first, half, centres)
        Dim right = Build(first + half, count - half, centres)
        _nodes(index) = New BvhNode() With {
            .First = 0, .Count = 0, .Right = right, .Skip = _nodes.Count
        }
        Return index
    End Function

    ''' <summary>Returns the nodes with their boxes fitted to the given positions.</summary>
    Public Function Fitted(ByVal positions As Vector3(), ByVal triangles As Integer()) As BvhNode()
        ' Fitting works on a copy, so fitting to a posed mesh leaves the stored boxes at rest.
        Dim defined = _nodes.ToArray()
        ' Children always have higher indices than their parent, so walking backwards fits them
        ' first.
        For node = defined.Length - 1 To 0 Step -1
            Dim box = defined(node)
            Dim low As New Vector3(Single.MaxValue)
            Dim high As New Vector3(Single.MinValue)
            If box.Count > 0 Then
                For triangle = box.First To box.First + box.Count - 1
                    Dim face As Integer = Order(triangle)
                    For corner = 0 To 2
                        Dim point = positions(triangles(3 * face + corner))
                        low = Vector3.Min(low, point)
                        high = Vector3.Max(high, point)
                    Next
                Next
            Else
                Dim lower = defined(node + 1)
                Dim upper = defined(box.Right)
                low = Vector3.Min(lower.Low, upper.Low)
                high = Vector3.Max(lower.High, upper.High)
            End If
            box.Low = low
            box.High = high
            defined(node) = box
        Next
        Return defined
    End Function

    ''' <summary>Traces a ray after refitting the boxes to the given positions.</summary>
    Public Function Trace(ByVal positions As Vector3(), ByVal triangles As Integer(),
                          ByVal origin As Vector3, ByVal direction As Vector3, ByVal far As Single,
                          ByRef triangle As Integer, ByRef u As Single, ByRef v As Single) As Single
        ' This overload refits every node on each call, costing time in proportion to nodes plus
        ' triangles. For many rays on one pose, fit once and pass the boxes to the other overload.
        Return Trace(Fitted(positions, triangles), positions, triangles, origin, direction, far, triangle, u, v)
    End Function

    ''' <summary>Trace the ray to a mesh.</summary>
    Public Function Trace(ByVal boxes As BvhNode(), ByVal positions As Vector3(), ByVal triangles As Integer(),
                          ByVal origin As Vector3, ByVal direction As Vector3, ByVal far As Single,
                          ByRef triangle As Integer, ByRef u As Single, ByRef v As Single) As Single
        Dim nearest As Single = far
        triangle = -1
        ' Near-zero direction components are replaced by 1e-12, so the slab test never divides by
        ' zero.
        Dim reciprocal As New Vector3(
            1.0F / If(MathF.Abs(direction.X) > 1.0E-12F, direction.X, 1.0E-12F),
            1.0F / If(MathF.Abs(direction.Y) > 1.0E-12F, direction.Y, 1.0E-12F),
            1.0F / If(MathF.Abs(direction.Z) > 1.0E-12F, direction.Z, 1.0E-12F))

        Dim node = 0
        Dim hitU As Single
        Dim hitV As Single
        Do While node < boxes.Length
            Dim box = boxes(node)
            Dim lower = (box.Low - origin) * reciprocal
            Dim upper = (box.High - origin) * reciprocal
            Dim entries = Vector3.Min(lower, upper)
            Dim exits = Vector3.Max(lower, upper)
            ' Entry is clamped at 0 and exit at the nearest hit so far. Boxes behind the origin or
            ' beyond a found hit are skipped, and the limit tightens as hits are found.
            Dim enter = MathF.Max(MathF.Max(entries.X, entries.Y), MathF.Max(entries.Z, 0.0F))
            Dim leave = MathF.Min(MathF.Min(exits.X, exits.Y), MathF.Min(exits.Z, nearest))
            If enter > leave Then
                ' A missed box skips its whole subtree. A hit inner node descends to its left
                ' child next, and its right child is reached through the left subtree's Skip.
                node = box.Skip
                Continue Do
            End If
            If box.Count > 0 Then
                For ordered = box.First To box.First + box.Count - 1
                    Dim candidate As Integer = Order(ordered)
                    Dim distance As Single = Hit(positions(triangles(3 * candidate)), positions(triangles(3 * candidate + 1)), positions(triangles(3 * candidate + 2)), origin, direction, hitU, hitV)
                    ' Hit returns -1 on a miss, and hits at or behind the origin are rejected.
                    If distance > 0.0F AndAlso distance < nearest Then
                        nearest = distance
                        triangle = candidate
                        u = hitU
                        v = hitV
                    End If
                Next

                node = box.Skip
            Else
                node += 1
            End If
        Loop

        ' On a miss the result is positive infinity even when far was finite, triangle is -1, and
        ' u and v are left untouched.
        If triangle >= 0 Then Return nearest
        Return Single.PositiveInfinity
    End Function

    '''<summary>Returns the distance along the ray to a triangle, or -1 when the ray misses it.</summary>
    Private Shared Function Hit(a As Vector3, b As Vector3, c As Vector3, origin As Vector3, direction As Vector3, ByRef u As Single, ByRef v As Single) As Single
        ' u and v are the barycentric weights of b and c, so the hit point is a + u*e1 + v*e2. The
        ' distance is in multiples of the direction's length, the same units as far.
        Dim e1 As Vector3 = b - a
        Dim e2 As Vector3 = c - a
        Dim p As Vector3 = Vector3.Cross(direction, e2)
        Dim determinant As Single = Vector3.Dot(e1, p)
        ' A near-zero determinant means the ray runs parallel to the plane. Only its size is
        ' tested, so both windings are hit.
        If MathF.Abs(determinant) < 1.0E-12F Then Return -1.0F
        Dim inverse As Single = 1.0F / determinant
        Dim tv As Vector3 = origin - a
        u = Vector3.Dot(tv, p) * inverse
        ' u and v may already be written when the function then reports a miss.
        If u < 0.0F OrElse u > 1.0F Then Return -1.0F
        Dim q As Vector3 = Vector3.Cross(tv, e1)
        v = Vector3.Dot(direction, q) * inverse
        If v < 0.0F OrElse u + v > 1.0F Then Return -1.0F
        Return Vector3.Dot(e2, q) * inverse
    End Function
End Class

End Namespace
