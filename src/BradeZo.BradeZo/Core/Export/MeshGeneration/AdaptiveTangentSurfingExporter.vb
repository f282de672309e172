' Turns a compiled scene's distance field into a triangle mesh through a native library, then
' writes it as OBJ or binary STL. Export checks the path and extension, then calls Generate.
' Generate takes the scene bounds, shrinks them with FitBounds and FitBoundsPass, and fills
' NativeSettings. It calls the native mesher with a callback that samples the scene, copies out
' the vertex and index buffers and releases the native handle. RepairCornerNormals then splits
' vertices whose normals disagree with their triangles. PositionIndices groups vertices that share
' a position; the repair step, the OBJ writer and CountOpenEdges all rely on it.
Imports System.Globalization
Imports System.IO
Imports System.Numerics
Imports System.Runtime.InteropServices
Imports System.Text
Imports BradeZo.BradeZo.Core.SDF.Evaluation
Imports BradeZo.BradeZo.Utils.Math

Namespace Core.Export.MeshGeneration
''' <summary>
'''  C++ ATS mesh reconstruction engine for active SDF export.
''' </summary>
Partial Public NotInheritable Class AdaptiveTangentSurfingExporter

    ''' <summary>
    ''' The mesh handle returned through the ByRef argument must be freed with NativeRelease. The
    ''' code treats any nonzero return as failure and reads the message from the buffer, whose
    ''' capacity is passed alongside it.
    ''' </summary>
    <DllImport("phantom_ats_bridge", EntryPoint:="ats_generate_v5", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function NativeGenerate(callback As FieldCallback, context As IntPtr, ByRef settings As NativeSettings, ByRef mesh As IntPtr, errorText As StringBuilder, errorCapacity As UInteger) As Integer
    End Function

    <DllImport("phantom_ats_bridge", EntryPoint:="ats_release", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Sub NativeRelease(mesh As IntPtr)
    End Sub

    ''' <summary>
    ''' The vertex count is in vertices, not floats; the caller allocates eight floats per vertex.
    ''' </summary>
    <DllImport("phantom_ats_bridge", EntryPoint:="ats_mesh_counts", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function NativeCounts(mesh As IntPtr, ByRef vertices As UInteger, ByRef indices As UInteger) As Integer
    End Function

    ''' <summary>
    ''' Here count is the number of floats, eight per vertex, not the vertex count.
    ''' </summary>
    <DllImport("phantom_ats_bridge", EntryPoint:="ats_mesh_copy_vertices", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function NativeCopyVertices(mesh As IntPtr, <Out> vertices As Single(), count As UInteger) As Integer
    End Function

    <DllImport("phantom_ats_bridge", EntryPoint:="ats_mesh_copy_indices", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function NativeCopyIndices(mesh As IntPtr, <Out> indices As UInteger(), count As UInteger) As Integer
    End Function

    ''' <summary>
    ''' The context pointer is passed as IntPtr.Zero and ignored; the lambda captures the scene
    ''' directly instead.
    ''' </summary>
    <UnmanagedFunctionPointer(CallingConvention.Cdecl)>
    Private Delegate Function FieldCallback(x As Single, y As Single, z As Single, context As IntPtr) As Single

    ''' <summary>
    ''' Sequential layout means field order and types must match the native structure exactly;
    ''' reordering or retyping a field corrupts every setting after it.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Private Structure NativeSettings
        Public MinX As Single
        Public MinY As Single
        Public MinZ As Single
        Public MaxX As Single
        Public MaxY As Single
        Public MaxZ As Single
        Public MaxEdge As Single
        Public MinEdge As Single
        Public AngleTolerance As Single
        Public SeamRelaxation As Integer
        Public GridResolution As Integer
        Public SeedsPerChunk As Integer
        Public Threads As Integer
        Public MaxHoleEdges As Integer
        Public SeedCell As Single
        ''' <summary>
        ''' Booleans and enums cross as Integer: RemeshThin is 0 or 1, and Method is the enum's
        ''' numeric value.
        ''' </summary>
        Public RemeshThin As Integer
        Public Method As Integer
    End Structure

    ''' <summary>
    ''' This is a dot-product threshold between unit vectors: 0.5 is the cosine of 60 degrees. A
    ''' vertex normal further than that from its face normal gets a split vertex.
    ''' </summary>
    Private Const CornerNormalLimit As Single = 0.5F

    ''' <summary>
    ''' All members are Shared, so the private constructor prevents instances.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Convenience overload: only MaxEdge is set and every other setting keeps its
    ''' MeshExportSettings default.
    ''' </summary>
    Public Shared Function Generate(scene As CompiledScene, Optional ByVal maxEdge As Single = 0) As GeneratedMesh
        Return Generate(scene, New MeshExportSettings With {.MaxEdge = maxEdge})
    End Function

    ''' <summary>
    ''' Meshes the scene's field in the native engine, inside the fitted export bounds, and
    ''' returns the mesh with its corner normals repaired.
    ''' </summary>
    Public Shared Function Generate(scene As CompiledScene, settings As MeshExportSettings) As GeneratedMesh
        If scene Is Nothing Then Throw New ArgumentNullException(NameOf(scene))
        If settings Is Nothing Then Throw New ArgumentNullException(NameOf(settings))
        settings.Validate()

        Dim bounds = FitBounds(scene, ExportBounds(scene))
        ' The finest edge is the grid cell (the largest side over the resolution, or MaxEdge when
        ' that is finer) divided by the feature detail.
        Dim cell = MathF.Max(bounds.Size.X, MathF.Max(bounds.Size.Y, bounds.Size.Z)) / settings.Resolution
        ' A MaxEdge of zero or less leaves the resolution-based cell unchanged.
        If settings.MaxEdge > 0 Then cell = MathF.Min(cell, settings.MaxEdge)
        ' Example: largest side 10 and Resolution 100 give a cell of 0.1. A MaxEdge of 0.05 lowers
        ' it to 0.05, and FeatureDetail 4 then gives MinEdge 0.0125.
        Dim native As New NativeSettings With {
            .MinX = bounds.Min.X, .MinY = bounds.Min.Y, .MinZ = bounds.Min.Z,
            .MaxX = bounds.Max.X, .MaxY = bounds.Max.Y, .MaxZ = bounds.Max.Z,
            .MaxEdge = settings.MaxEdge,
            .MinEdge = cell / settings.FeatureDetail,
            .AngleTolerance = settings.AngleToleranceDegrees,
            .SeamRelaxation = settings.SeamRelaxation,
            .GridResolution = settings.Resolution,
            .SeedsPerChunk = settings.SeedsPerChunk,
            .Threads = settings.Threads,
            .MaxHoleEdges = settings.MaxHoleEdges,
            .SeedCell = settings.SeedCell,
            .RemeshThin = If(settings.RemeshThin, 1, 0),
            .Method = CInt(settings.Method)}

        ' The native side samples the field through this callback; the delegate is kept alive
        ' until the call returns.
        Dim callback As FieldCallback = Function(x As Single, y As Single, z As Single, context As IntPtr) scene.GetDistance(New Vector3(x, y, z))
        ' The buffer capacity is passed to the native call so it knows how many characters it may
        ' write.
        Dim errorText As New StringBuilder(1024)
        Dim handle = IntPtr.Zero
        Try
            ' On failure the native message is used when one was written, otherwise a generic one.
            If NativeGenerate(callback, IntPtr.Zero, native, handle, errorText, CUInt(errorText.Capacity)) <> 0 Then
                Throw New InvalidOperationException(If(errorText.Length > 0, errorText.ToString(), "Mesh generation failed."))
            End If

            Dim vertexCount As UInteger
            Dim indexCount As UInteger
            If NativeCounts(handle, vertexCount, indexCount) <> 0 Then Throw New InvalidOperationException("Mesh generation failed.")

            ' Each vertex is eight floats: position at 0–2, normal at 3–5 and texture coordinates
            ' at 6–7, the layout the writers and the repair step read. A count of zero gives an
            ' empty array.
            Dim vertices = New Single(CInt(vertexCount) * 8 - 1) {}
            Dim indices = New UInteger(CInt(indexCount) - 1) {}
            If NativeCopyVertices(handle, vertices, CUInt(vertices.Length)) <> 0 OrElse
               NativeCopyIndices(handle, indices, indexCount) <> 0 Then
                Throw New InvalidOperationException("Mesh generation failed.")
            End If

            ' Repair works only on the managed copies, so the native mesh can be released in
            ' Finally right after.
            Return RepairCornerNormals(vertices, indices)
        Finally
            ' Runs on success and on every exception; a handle still at zero means nothing was
            ' allocated.
            If handle <> IntPtr.Zero Then NativeRelease(handle)
            GC.KeepAlive(callback)
        End Try
    End Function

    Public Shared Function Export(scene As CompiledScene, path As String, Optional ByVal maxEdge As Single = 0) As GeneratedMesh
        Return Export(scene, path, New MeshExportSettings With {.MaxEdge = maxEdge})
    End Function

    ''' <summary>
    ''' The path is checked before meshing, so a bad path fails before any expensive generation.
    ''' </summary>
    Public Shared Function Export(scene As CompiledScene, path As String, settings As MeshExportSettings) As GeneratedMesh
        If String.IsNullOrWhiteSpace(path) Then
            Throw New ArgumentException("Choose a mesh file path.", NameOf(path))
        End If

        ' The extension comparison is case-insensitive, so ".OBJ" and ".Stl" are accepted.
        Dim extension = Global.System.IO.Path.GetExtension(path).ToLowerInvariant()
        If extension <> ".obj" AndAlso extension <> ".stl" Then
            Throw New NotSupportedException("Mesh export supports OBJ and STL files.")
        End If

        Dim mesh = Generate(scene, settings)
        ' The temporary file sits next to the target with a unique suffix, so the target is
        ' touched only once a complete file exists.
        Dim tempPath = path & ".tmp." & Guid.NewGuid().ToString("N")

        Try
            If extension = ".obj" Then
                WriteObj(tempPath, mesh)
            Else
                WriteStl(tempPath, mesh)
            End If
            ' Overwrite is allowed, so an existing file at the path is replaced by the finished
            ' temporary file.
            File.Move(tempPath, path, True)
        Finally
            ' After a successful move the temporary file is gone; after a failed write the partial
            ' file is removed here.
            If File.Exists(tempPath) Then
                File.Delete(tempPath)
            End If
        End Try

        Return mesh
    End Function

    ''' <summary>
    ''' Gives each triangle corner a normal within 60 degrees of its face. It reuses a vertex at the
    ''' same position when one matches and appends a copy otherwise.
    ''' </summary>
    Private Shared Function RepairCornerNormals(vertices As Single(), indices As UInteger()) As GeneratedMesh
        ' Each entry holds the corner's position in indices, the unit face normal and the squared
        ' doubled area, which serves as its priority.
        Dim duplicates As New List(Of (Corner As Integer, Normal As Vector3, LengthSquared As Single))()

        For triangle = 0 To indices.Length - 1 Step 3
            Dim ia = CInt(indices(triangle)) * 8
            Dim ib = CInt(indices(triangle + 1)) * 8
            Dim ic = CInt(indices(triangle + 2)) * 8
            Dim origin = New Vector3(vertices(ia), vertices(ia + 1), vertices(ia + 2))
            Dim geometricNormal = Vector3.Cross(New Vector3(vertices(ib), vertices(ib + 1), vertices(ib + 2)) - origin,
                                                New Vector3(vertices(ic), vertices(ic + 1), vertices(ic + 2)) - origin)
            Dim doubledAreaSquared = geometricNormal.LengthSquared()

            ' Near-degenerate triangles, with squared doubled area under 1e-24, have no usable
            ' normal and are left as they are.
            If doubledAreaSquared < 0.000000000000000000000001F Then Continue For

            ' Dividing the cross product by its length gives the unit face normal; the squared
            ' length is kept as the weight.
            geometricNormal /= MathF.Sqrt(doubledAreaSquared)

            For corner = triangle To triangle + 2
                Dim offset = CInt(indices(corner)) * 8
                If Vector3.Dot(geometricNormal, New Vector3(vertices(offset + 3), vertices(offset + 4), vertices(offset + 5))) < CornerNormalLimit Then
                    duplicates.Add((corner, geometricNormal, doubledAreaSquared))
                End If
            Next
        Next

        ' With nothing flagged, the native arrays are returned unchanged.
        If duplicates.Count = 0 Then Return New GeneratedMesh(vertices, indices)

        ' Larger triangles are handled first, with ties broken by corner order, so the result is
        ' deterministic. A big face creates a split vertex that smaller faces with a similar
        ' normal then reuse.
        duplicates.Sort(Function(x, y)
                            If x.LengthSquared <> y.LengthSquared Then
                                Return y.LengthSquared.CompareTo(x.LengthSquared)
                            End If
                            Return x.Corner.CompareTo(y.Corner)
                        End Function)

        Dim positions = PositionIndices(vertices)
        ' Lists are created only for the positions of flagged corners, keeping the candidate
        ' search local.
        Dim verticesAtPosition As New Dictionary(Of Integer, List(Of Integer))()

        For Each duplicate In duplicates
            verticesAtPosition(positions(CInt(indices(duplicate.Corner)))) = New List(Of Integer)()
        Next
        ' Each list then collects every original vertex at that position, the flagged corner's own
        ' vertex included.
        For vertex = 0 To positions.Length - 1
            Dim verticesAtThisPosition As List(Of Integer) = Nothing
            If verticesAtPosition.TryGetValue(positions(vertex), verticesAtThisPosition) Then
                verticesAtThisPosition.Add(vertex)
            End If
        Next

        Dim expandedVertices As New List(Of Single)(vertices)

        For Each duplicate In duplicates
            Dim sourceVertex = CInt(indices(duplicate.Corner))
            Dim candidates = verticesAtPosition(positions(sourceVertex))
            Dim target As Integer = -1
            ' Starting at the limit means only candidates within 60 degrees qualify. On equal dot
            ' products the later candidate wins, because the test is >=.
            Dim bestDot = CornerNormalLimit
            For Each candidate In candidates
                Dim candidateOffset = candidate * 8
                Dim dot = Vector3.Dot(duplicate.Normal, New Vector3(expandedVertices(candidateOffset + 3),
                                                                     expandedVertices(candidateOffset + 4),
                                                                     expandedVertices(candidateOffset + 5)))
                If dot >= bestDot Then
                    target = candidate
                    bestDot = dot
                End If
            Next

            ' No candidate matched, so a new vertex copies the source position and texture
            ' coordinates and takes the face normal. Adding it to the candidates lets later
            ' corners at this position reuse it.
            If target < 0 Then
                target = expandedVertices.Count \ 8
                Dim offset = sourceVertex * 8
                expandedVertices.AddRange({expandedVertices(offset), expandedVertices(offset + 1), expandedVertices(offset + 2),
                                           duplicate.Normal.X, duplicate.Normal.Y, duplicate.Normal.Z,
                                           expandedVertices(offset + 6), expandedVertices(offset + 7)})
                candidates.Add(target)
            End If

            ' Only this corner is redirected; other triangles keep their references to the
            ' original vertex.
            indices(duplicate.Corner) = CUInt(target)
        Next

        Return New GeneratedMesh(expandedVertices.ToArray(), indices)
    End Function

    ''' <summary>
    ''' The scene's own bounds are preferred and LooseBounds is only a fallback; both are padded by
    ''' EnsureVolume.
    ''' </summary>
    Private Shared Function ExportBounds(scene As CompiledScene) As BoundingBox
        Dim bounds = scene.GetBounds()
        If bounds.IsFinite Then Return EnsureVolume(bounds)

        bounds = scene.LooseBounds
        If Not bounds.IsFinite Then Throw New InvalidOperationException("The scene needs finite mesh export bounds.")

        Return EnsureVolume(bounds)
    End Function

    ' Fits export bounds to the surface with a few evaluation-only passes,
    ' restarted so the subdivision budget spreads over the shrinking search
    ' space, then caps the result with a small relative margin.
    Friend Shared Function FitBounds(scene As CompiledScene, bounds As BoundingBox) As BoundingBox
        ' At most three passes, each restarting with a full budget on the smaller box. A pass
        ' stops the loop when it shrinks the largest side by less than 10%, for example 100 to 95.
        For pass = 1 To 3
            Dim previousSize = MathF.Max(bounds.Size.X, MathF.Max(bounds.Size.Y, bounds.Size.Z))
            bounds = FitBoundsPass(scene, bounds)
            If MathF.Max(bounds.Size.X, MathF.Max(bounds.Size.Y, bounds.Size.Z)) > previousSize * 0.9F Then Exit For
        Next

        Dim sizeExport = MathF.Max(bounds.Size.X, MathF.Max(bounds.Size.Y, bounds.Size.Z))
        ' The margin is 1% of the largest side, at least 0.001; a largest side of 10 gives 0.1 on
        ' each face.
        Return bounds.Expanded(MathF.Max(0.001F, sizeExport * 0.01F))
    End Function

    Private Shared Function FitBoundsPass(scene As CompiledScene, bounds As BoundingBox) As BoundingBox
        ' Subdivision stops at 1/64 of the incoming box's largest side, so each pass refines
        ' relative to its own input.
        Dim cellSize = MathF.Max(bounds.Size.X, MathF.Max(bounds.Size.Y, bounds.Size.Z)) / 64
        Dim fitted = BoundingBox.Empty
        ' A hard subdivision budget keeps the export bounded on prohibitive scenes
        ' while still resolving the surface near its extremes.
        Dim budget = 400000
        ' A stack gives depth-first traversal, so pending cells stay few compared with a
        ' breadth-first queue.
        Dim pending As New Stack(Of BoundingBox)()
        pending.Push(bounds)

        Do While pending.Count > 0
            Dim cell = pending.Pop()
            Dim size = cell.Size
            Dim center = cell.Center
            Dim largestSide = MathF.Max(size.X, MathF.Max(size.Y, size.Z))

            ' Once the budget is spent, remaining cells are kept whole without sampling. The box
            ' can then be looser, but no unvisited region is dropped.
            If budget <= 0 Then
                fitted = BoundingBox.Union(fitted, cell)
                Continue Do
            End If

            budget -= 1
            Dim distance = scene.GetDistance(center)
            If Not Single.IsFinite(distance) Then
                Throw New InvalidOperationException("The scene field returned a nonfinite distance.")
            End If

            ' The whole cell lies within half its diagonal of the center. A sampled distance
            ' larger than that puts the cell entirely on one side of the surface, so it is culled.
            If MathF.Abs(distance) > size.Length() * 0.5F Then Continue Do

            ' Cells small enough and not culled count as surface-bearing and widen the result.
            If largestSide <= cellSize Then
                fitted = BoundingBox.Union(fitted, cell)
                Continue Do
            End If

            ' Only axes longer than half the largest side are halved. Size (4,1,3) splits X and Z
            ' (3 > 2) but not Y, giving four children.
            Dim splitX = size.X > largestSide * 0.5F
            Dim splitY = size.Y > largestSide * 0.5F
            Dim splitZ = size.Z > largestSide * 0.5F

            For x = 0 To If(splitX, 1, 0)
                For y = 0 To If(splitY, 1, 0)
                    For z = 0 To If(splitZ, 1, 0)
                        ' Index 0 takes the lower half and 1 the upper half. An unsplit axis runs
                        ' only index 0 and keeps the cell's full range.
                        Dim minimum = New Vector3(If(x = 0, cell.Min.X, center.X), If(y = 0, cell.Min.Y, center.Y), If(z = 0, cell.Min.Z, center.Z))
                        Dim maximum = New Vector3(If(splitX AndAlso x = 0, center.X, cell.Max.X),
                                                  If(splitY AndAlso y = 0, center.Y, cell.Max.Y),
                                                  If(splitZ AndAlso z = 0, center.Z, cell.Max.Z))
                        pending.Push(New BoundingBox(minimum, maximum))
                    Next
                Next
            Next
        Loop

        ' A result that is not finite is rejected rather than passed to the native mesher.
        If Not fitted.IsFinite Then Throw New InvalidOperationException("The scene has no surface within its export bounds.")

        Return fitted
    End Function

    Private Shared Function EnsureVolume(bounds As BoundingBox) As BoundingBox
        ' Padding is 0.1% of the largest side, at least 0.001, so flat bounds gain thickness. Size
        ' (2,2,0) pads by 0.002, making Z 0.004 thick.
        Dim padding = MathF.Max(0.001F, MathF.Max(bounds.Size.X, MathF.Max(bounds.Size.Y, bounds.Size.Z)) * 0.001F)
        Dim expanded = bounds.Expanded(padding)
        If Not expanded.IsFinite OrElse expanded.Size.X <= 0 OrElse expanded.Size.Y <= 0 OrElse expanded.Size.Z <= 0 Then
            Throw New InvalidOperationException("Mesh export bounds must be finite and three-dimensional.")
        End If

        Return expanded
    End Function

    ''' <summary>
    ''' Writes positions once each, deduplicated, but texture coordinates and normals once per
    ''' vertex. Each face corner then combines its position id with its own vertex index.
    ''' </summary>
    Private Shared Sub WriteObj(path As String, mesh As GeneratedMesh)
        ' UTF-8 without a byte-order mark, replacing any existing file, with a 64 KB buffer.
        Using writer As New IO.StreamWriter(path, False, New UTF8Encoding(False), 65536)
            writer.WriteLine("# BradeZo / Adaptive Tangent Surfing")
            Dim positions = PositionIndices(mesh)
            Dim positionCount = 0
            For vertex = 0 To mesh.VertexCount - 1
                ' Position ids are handed out in vertex order, so an id equal to positionCount is
                ' new. Writing it then makes the nth v line match id n-1.
                If positions(vertex) >= positionCount Then
                    positionCount += 1
                    Dim offset = vertex * 8
                    writer.WriteLine($"v {Format(mesh.Vertices(offset))} {Format(mesh.Vertices(offset + 1))} {Format(mesh.Vertices(offset + 2))}")
                End If
            Next

            For vertex = 0 To mesh.VertexCount - 1
                Dim offset = vertex * 8
                writer.WriteLine($"vt {Format(mesh.Vertices(offset + 6))} {Format(mesh.Vertices(offset + 7))}")
            Next

            For vertex = 0 To mesh.VertexCount - 1
                Dim offset = vertex * 8
                writer.WriteLine($"vn {Format(mesh.Vertices(offset + 3))} {Format(mesh.Vertices(offset + 4))} {Format(mesh.Vertices(offset + 5))}")
            Next

            For triangle = 0 To mesh.Indices.Length - 1 Step 3
                ' OBJ indices are 1-based, so both vertex and position indices are shifted by one.
                Dim a = mesh.Indices(triangle) + 1UI
                Dim b = mesh.Indices(triangle + 1) + 1UI
                Dim c = mesh.Indices(triangle + 2) + 1UI
                Dim pa = positions(CInt(a) - 1) + 1, pb = positions(CInt(b) - 1) + 1, pc = positions(CInt(c) - 1) + 1
                writer.WriteLine($"f {pa}/{a}/{a} {pb}/{b}/{b} {pc}/{c}/{c}")
            Next
        End Using
    End Sub

    Friend Shared Function PositionIndices(mesh As GeneratedMesh) As Integer()
        Return PositionIndices(mesh.Vertices)
    End Function

    ''' <summary>
    ''' Counts edges used by exactly one triangle. Corners are compared by position id, so vertices
    ''' split for normals do not create false open edges.
    ''' </summary>
    Public Shared Function CountOpenEdges(mesh As GeneratedMesh) As Integer
        If mesh Is Nothing Then Throw New ArgumentNullException(NameOf(mesh))

        Dim positions = PositionIndices(mesh.Vertices)
        Dim counts As New Dictionary(Of Long, Integer)(mesh.Indices.Length)
        ' Stopping at Length-3 skips a trailing incomplete triple.
        For triangle = 0 To mesh.Indices.Length - 3 Step 3
            For edge = 0 To 2
                Dim first = positions(CInt(mesh.Indices(triangle + edge)))
                Dim second = positions(CInt(mesh.Indices(triangle + ((edge + 1) Mod 3))))
                ' Edges whose ends share a position are collapsed and not counted.
                If first = second Then Continue For

                ' The smaller id goes in the high 32 bits, so edges a–b and b–a share a key; ids 3
                ' and 7 give (3 << 32) Or 7.
                Dim key = (CLng(Math.Min(first, second)) << 32) Or Math.Max(first, second)
                Dim current As Integer
                counts.TryGetValue(key, current)
                counts(key) = current + 1
            Next
        Next

        ' Only edges seen once count; edges shared by three or more triangles are not reported.
        Return counts.Values.Where(Function(count) count = 1).Count()
    End Function

    ''' <summary>
    ''' Vertices get the same id only when their positions are exactly equal as Vector3 keys; ids
    ''' follow first-seen order from 0.
    ''' </summary>
    Private Shared Function PositionIndices(vertices As Single()) As Integer()
        Dim positions = New Integer(vertices.Length \ 8 - 1) {}
        Dim indices As New Dictionary(Of Vector3, Integer)(positions.Length)
        For vertex = 0 To positions.Length - 1
            Dim offset = vertex * 8
            Dim position = New Vector3(vertices(offset), vertices(offset + 1), vertices(offset + 2))
            Dim current As Integer
            If Not indices.TryGetValue(position, current) Then
                current = indices.Count
                indices.Add(position, current)
            End If
            positions(vertex) = current
        Next
        Return positions
    End Function

    ''' <summary>
    ''' Binary STL: an 80-byte zero header, a 32-bit triangle count, then 50 bytes per triangle.
    ''' CreateNew fails if the file exists, which the unique temporary name avoids.
    ''' </summary>
    Private Shared Sub WriteStl(path As String, mesh As GeneratedMesh)
        Using writer As New BinaryWriter(New FileStream(path, FileMode.CreateNew, FileAccess.Write, FileShare.None))
            writer.Write(New Byte(79) {})
            writer.Write(CUInt(mesh.TriangleCount))

            For triangle = 0 To mesh.Indices.Length - 1 Step 3
                Dim oa = CInt(mesh.Indices(triangle)) * 8
                Dim ob = CInt(mesh.Indices(triangle + 1)) * 8
                Dim oc = CInt(mesh.Indices(triangle + 2)) * 8
                Dim a = New Vector3(mesh.Vertices(oa), mesh.Vertices(oa + 1), mesh.Vertices(oa + 2))
                Dim b = New Vector3(mesh.Vertices(ob), mesh.Vertices(ob + 1), mesh.Vertices(ob + 2))
                Dim c = New Vector3(mesh.Vertices(oc), mesh.Vertices(oc + 1), mesh.Vertices(oc + 2))
                Dim normal = Vector3.Cross(b - a, c - a)
                ' The facet normal is recomputed from positions and ignores vertex normals;
                ' near-degenerate triangles get a zero normal.
                normal = If(normal.LengthSquared() > 0.000000000001F, Vector3.Normalize(normal), Vector3.Zero)

                writer.Write(normal.X)
                writer.Write(normal.Y)
                writer.Write(normal.Z)

                For Each position In {a, b, c}
                    writer.Write(position.X)
                    writer.Write(position.Y)
                    writer.Write(position.Z)
                Next

                ' The 16-bit attribute field of each facet is written as zero.
                writer.Write(CUShort(0))
            Next
        End Using
    End Sub

    ''' <summary>
    ''' The "R" format round-trips the Single exactly, and invariant culture keeps "." as the
    ''' decimal separator in any locale.
    ''' </summary>
    Private Shared Function Format(value As Single) As String
        Return value.ToString("R", CultureInfo.InvariantCulture)
    End Function

End Class
End Namespace
