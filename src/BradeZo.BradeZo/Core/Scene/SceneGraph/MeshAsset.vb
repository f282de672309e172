' Loads skeletal mesh files through a process-wide cache keyed by full path, where an entry is
' reused only while the file's last write time is unchanged, so several nodes can share one asset.
' Construction converts materials, skins the rest pose once and builds a MeshBvh over it. Skin
' combines the per-influence matrices from InfluenceMatrices with up to four weights per vertex.
' SmoothNormals depends on Weld, which lazily groups vertices by rest position and indexes the
' faces around each vertex and each location. ToMaterial clamps the imported values and resolves
' textures through TextureFile, which writes embedded images to a folder for each source.
Imports System.IO
Imports BradeZo.MeshImport
Imports System.Numerics
Imports System.Security.Cryptography
Imports System.Collections.Concurrent

Namespace Core.Scene.SceneGraph

Public NotInheritable Class MeshAsset
    ''' <summary>
    ''' Maps each vertex to its welded location index. It is filled by Weld together with the two
    ''' tables below, and stays Nothing until Weld first runs.
    ''' </summary>
    Private _placeOf As Integer()
    ''' <summary>
    ''' Holds, for each welded location, the distinct triangles that touch any vertex at that
    ''' location.
    ''' </summary>
    Private _placeFaces As Integer()()
    ''' <summary>
    ''' Holds, for each vertex, the triangles whose corners reference that exact vertex index.
    ''' </summary>
    Private _vertexFaces As Integer()()

    '''<summary>The loaded cache of meshes.</summary>
    ' Multiple nodes share an asset; only the skin pose and materials are per instance.
    Private Shared ReadOnly Cache As New ConcurrentDictionary(Of String, (Modified As Date, Asset As MeshAsset))(StringComparer.OrdinalIgnoreCase)

    '''<summary>Gets the absolute file path this asset was loaded from.</summary>
    Public ReadOnly Property Source As String
    '''<summary>Gets the imported mesh data.</summary>
    Public ReadOnly Property Imported As ImportedSkeletalMesh
    '''<summary>Gets the default materials taken from the file order.</summary>
    Public ReadOnly Property Materials As SurfaceMaterial()
    '''<summary>Gets the rest pose position of every vertex.</summary>
    Public ReadOnly Property RestPositions As Vector3()
    '''<summary>Gets the bounding volume hierarchy built over the rest pose.</summary>
    Public ReadOnly Property Tree As MeshBvh
    '''<summary>Gets the triangle total for complexity budgeting.</summary>
    Public ReadOnly Property TriangleCount As Integer
        Get
            ' Triangles is a flat list with three vertex indices per triangle, so integer division
            ' counts whole triangles and ignores a partial trailing triple.
            Return Imported.Triangles.Length \ 3
        End Get
    End Property

    '''<summary>Creates an asset, skins its rest pose and builds its hierarchy.</summary>
    Private Sub New(ByVal source As String, ByVal imported As ImportedSkeletalMesh)
        Me.Source = source
        Me.Imported = imported
        ' Materials are converted in file order, so index i here matches imported material i.
        Materials = imported.Materials.Select(Function(material) ToMaterial(material, imported)).ToArray()
        Dim normals As Vector3() = Nothing
        Dim positions As Vector3() = Nothing
        ' An identity world with no deltas makes every joint influence Bind times RestWorld, which
        ' yields the rest pose. The skinned normals are discarded here.
        Skin(Numerics.Matrix4x4.Identity, Nothing, positions, normals)
        RestPositions = positions
        ' The tree topology is fixed to the rest pose, and deformed poses only refit its boxes.
        Tree = New MeshBvh(positions, imported.Triangles)
    End Sub

    '''<summary>Load a skeletal mesh.</summary>
    Public Shared Function Load(ByVal path As String) As MeshAsset
        If String.IsNullOrWhiteSpace(path) Then Throw New ArgumentException("A model file is needed.", NameOf(path))
        Dim full As String = System.IO.Path.GetFullPath(path)
        If Not File.Exists(full) Then Throw New FileNotFoundException("The model file was not found.", full)

        Dim touched As Date = File.GetLastWriteTimeUtc(full)
        Dim cached As (Modified As Date, Asset As MeshAsset) = Nothing
        ' A cached asset is returned only when its recorded UTC write time matches the file's
        ' current one, so an edited file is read again.
        If Cache.TryGetValue(full, cached) AndAlso cached.Modified = touched Then Return cached.Asset

        Dim asset As New MeshAsset(full, SkeletalMeshReader.Read(full, 30.0F))
        ' The indexer replaces any stale entry for the same path.
        Cache(full) = (touched, asset)
        Return asset
    End Function

    '''<summary>Try to load a skeletal model file.</summary>
    Public Shared Function TryLoad(ByVal path As String) As MeshAsset
        ' Returns Nothing for I/O, data format, argument, access, unsupported and missing native
        ' library failures, while any other exception type propagates to the caller.
        Try
            Return Load(path)
        Catch exception As Exception When TypeOf exception Is IOException OrElse TypeOf exception Is InvalidDataException OrElse
                                          TypeOf exception Is ArgumentException OrElse TypeOf exception Is UnauthorizedAccessException OrElse
                                          TypeOf exception Is NotSupportedException OrElse TypeOf exception Is DllNotFoundException
            Return Nothing
        End Try
    End Function

    '''<summary>Gets the influence matrices given deltas as described by the scene.</summary>
    Public Function InfluenceMatrices(ByVal world As Numerics.Matrix4x4, ByVal deltas As Numerics.Matrix4x4()) As Numerics.Matrix4x4()
        ' Produces one matrix per influence, indexed in the same way as the entries of
        ' VertexInfluences.
        Dim matrices = New Numerics.Matrix4x4(Imported.Influences.Count - 1) {}
        For i = 0 To matrices.Length - 1
            Dim influence = Imported.Influences(i)
            ' An influence with a negative joint index is bound straight to the world transform
            ' and gets no joint delta.
            If influence.Joint < 0 Then
                matrices(i) = influence.Bind * world
            Else
                ' If deltas is Nothing or too short, the joint gets identity. For example, with
                ' two deltas, joint 5 uses identity.
                Dim delta = If(deltas IsNot Nothing AndAlso influence.Joint < deltas.Length,
                    deltas(influence.Joint),
                    Numerics.Matrix4x4.Identity)
                ' System.Numerics uses row vectors, so a point is transformed by Bind first, then
                ' by the joint rest world, then by world, and the delta is applied last.
                matrices(i) = influence.Bind * Imported.Joints(influence.Joint).RestWorld * world * delta
            End If
        Next
        Return matrices
    End Function

    '''<summary>Skin a mesh by using matrices and fill position and normals if required.</summary>
    Public Sub Skin(ByVal world As Numerics.Matrix4x4, ByVal deltas As Numerics.Matrix4x4(), ByRef positions As Vector3(), ByRef normals As Vector3())
        Dim influence = InfluenceMatrices(world, deltas)
        Dim vertices As Int32 = Imported.Positions.Length

        ' Caller buffers are reused when their length matches and replaced otherwise, which lets
        ' ByRef callers keep them from frame to frame.
        If positions Is Nothing OrElse positions.Length <> vertices Then positions = New Vector3(vertices - 1) {}
        If normals Is Nothing OrElse normals.Length <> vertices Then normals = New Vector3(vertices - 1) {}

        Dim vertexInfluences = Imported.VertexInfluences
        Dim vertexWeights = Imported.VertexWeights
        For vertex As Integer = 0 To vertices - 1
            Dim point = Imported.Positions(vertex)
            Dim normal = Imported.Normals(vertex)
            Dim p = Vector3.Zero
            Dim n = Vector3.Zero
            Dim slot = 0
            Do
                ' Each vertex has four flattened slots. For example, vertex 3, slot 2 reads entry
                ' 14.
                Dim weight = vertexWeights(4 * vertex + slot)
                ' Slots with zero or negative weight are skipped, so an unused slot's influence
                ' index is never read. The remaining weights are applied as given, without
                ' renormalizing.
                If weight > 0.0F Then
                    Dim matrix = influence(vertexInfluences(4 * vertex + slot))
                    p += Vector3.Transform(point, matrix) * weight
                    n += Vector3.TransformNormal(normal, matrix) * weight
                End If

                slot += 1
            Loop While slot < 4
            positions(vertex) = p
            ' A normal that cancels to near zero falls back to +Y.
            normals(vertex) = If(n.LengthSquared() > 1.0E-20F, Vector3.Normalize(n), Vector3.UnitY)
        Next
    End Sub

    '''<summary>Welds vertices that share a location and indexes the faces around them.</summary>
    Private Sub Weld()
        ' Welding uses the rest pose, so the tables are built once and stay valid for any deformed
        ' pose.
        If _placeOf Is Nothing Then
            ' Find the location of the vertices. Then weld those that share a location (crease) but keep their own normals at rest time.
            ' Then, find what triangles share a location.
            ' RestPositions is used, since welding is based on the rest pose and not the deformed pose.
            Dim vertices As Int32 = RestPositions.Length
            Dim low As New Vector3(Single.MaxValue)
            Dim high As New Vector3(Single.MinValue)
            For Each point In RestPositions
                low = Vector3.Min(low, point)
                high = Vector3.Max(high, point)
            Next

            ' The cell size is a millionth of the bounding box diagonal, with a floor of 1e-12.
            ' For example, a diagonal of 2 gives cells of 2e-6.
            Dim granularity As Single = Math.Max((high - low).Length() * 1.0E-6F, 1.0E-12F)

            Dim lookup = New Dictionary(Of (Int64, Int64, Int64), Integer)()
            Dim place = New Integer(vertices - 1) {}
            For vertex As Integer = 0 To vertices - 1
                Dim point = RestPositions(vertex)
                ' A point is keyed by its position rounded to whole cells. For example, with a
                ' cell size of 0.001, an X of 0.0104 gives key 10. Points that round to the same
                ' triple share a location.
                Dim key = (CLng(Math.Round(point.X / granularity)), CLng(Math.Round(point.Y / granularity)), CLng(Math.Round(point.Z / granularity)))
                Dim place_index As Integer
                If Not lookup.TryGetValue(key, place_index) Then
                    ' Locations are numbered densely in first-seen order, so they directly index
                    ' placeFaces.
                    place_index = lookup.Count
                    lookup(key) = place_index
                End If
                place(vertex) = place_index
            Next

            Dim triangles = Imported.Triangles
            Dim placeFaces = New List(Of Integer)(lookup.Count - 1) {}
            Dim vertexFaces = New List(Of Integer)(vertices - 1) {}
            For t = 0 To triangles.Length \ 3 - 1
                For corner = 0 To 2
                    Dim vertex = triangles(3 * t + corner) '3 corners
                    If vertexFaces(vertex) Is Nothing Then vertexFaces(vertex) = New List(Of Integer)()
                    vertexFaces(vertex).Add(t)

                    Dim place_index = place(vertex)
                    If placeFaces(place_index) Is Nothing Then placeFaces(place_index) = New List(Of Integer)()
                    ' Contains stops a triangle from being listed twice when two of its corners
                    ' weld to the same location.
                    If Not placeFaces(place_index).Contains(t) Then placeFaces(place_index).Add(t)
                Next
            Next

            ' Vertices and locations that no triangle uses get empty arrays, so SmoothNormals can
            ' iterate over them without null checks.
            _vertexFaces = vertexFaces.Select(Function(list) If(list Is Nothing, Array.Empty(Of Integer)(), list.ToArray())).ToArray()
            _placeFaces = placeFaces.Select(Function(list) If(list Is Nothing, Array.Empty(Of Integer)(), list.ToArray())).ToArray()
            ' This is assigned last, so a non-null _placeOf means the other two tables are ready.
            _placeOf = place
        End If
    End Sub

    '''<summary>Computes angle weighted normals, smoothing across welded faces that lie within the given angle.</summary>
    Public Sub SmoothNormals(ByVal positions As Vector3(), ByVal angle As Single, ByRef normals As Vector3())
        Weld()
        Dim triangles = Imported.Triangles
        Dim faces = triangles.Length \ 3
        Dim areaNormal = New Vector3(faces - 1) {}
        Dim unitNormal = New Vector3(faces - 1) {}
        For face = 0 To faces - 1
            Dim a = positions(triangles(3 * face))
            Dim b = positions(triangles(3 * face + 1))
            Dim c = positions(triangles(3 * face + 2))
            ' The cross product's length is twice the face area. A degenerate face gets a zero
            ' unit normal and so contributes nothing.
            areaNormal(face) = Vector3.Cross(b - a, c - a)
            unitNormal(face) = If(areaNormal(face).LengthSquared() > 1.0E-30F, Vector3.Normalize(areaNormal(face)), Vector3.Zero)
        Next

        ' The angle is clamped to 0 to 180 degrees, and a 1e-4 tolerance admits faces exactly at
        ' the limit. For example, 60 degrees gives cos 0.5, so the limit is 0.4999.
        Dim cosLimit As Single = MathF.Cos(Math.Clamp(angle, 0.0F, 180.0F) * MathF.PI / 180.0F) - 0.0001F
        ' Vertices skipped below keep whatever this array already holds, which is zero in a
        ' freshly allocated array.
        If normals Is Nothing OrElse normals.Length <> positions.Length Then normals = New Vector3(positions.Length - 1) {}
        For vertex As Integer = 0 To positions.Length - 1
            Dim reference = Vector3.Zero
            ' The reference uses only this vertex's own faces, so vertices split along a crease
            ' keep their own side.
            For Each face_index In _vertexFaces(vertex)
                reference += unitNormal(face_index)
            Next

            If reference.LengthSquared() < 1.0E-20F Then Continue For
            reference = Vector3.Normalize(reference)
            Dim smooth = Vector3.Zero
            Dim place_index = _placeOf(vertex)
            For Each face_index In _placeFaces(place_index)
                Dim dot = Vector3.Dot(unitNormal(face_index), reference)
                ' Comparing the absolute dot product lets faces with opposite winding count, and
                ' they are flipped to agree with the reference further down.
                If MathF.Abs(dot) < cosLimit Then Continue For

                Dim corner_slot = 0
                ' Finds which corner of the face lies at this location. If several corners do, the
                ' last one wins.
                For slot = 0 To 2
                    If _placeOf(triangles(3 * face_index + slot)) = place_index Then corner_slot = slot
                Next

                Dim origin = positions(triangles(3 * face_index + corner_slot))
                Dim e1 = positions(triangles(3 * face_index + (corner_slot + 1) Mod 3)) - origin
                Dim e2 = positions(triangles(3 * face_index + (corner_slot + 2) Mod 3)) - origin
                If e1.LengthSquared() < 1.0E-30F OrElse e2.LengthSquared() < 1.0E-30F Then Continue For

                ' The weight is the interior angle at this corner. For example, a right-angle
                ' corner contributes pi/2.
                Dim interior = MathF.Acos(Math.Clamp(Vector3.Dot(Vector3.Normalize(e1), Vector3.Normalize(e2)), -1.0F, 1.0F))
                smooth += (If(dot < 0.0F, -unitNormal(face_index), unitNormal(face_index))) * interior
            Next
            ' If the contributions cancel, the vertex falls back to its own reference normal.
            normals(vertex) = If(smooth.LengthSquared() > 1.0E-30F, Vector3.Normalize(smooth), reference)
        Next
    End Sub

    '''<summary>Convert the imported material to the scene graph surface material.</summary>
    Private Shared Function ToMaterial(ByVal material As ImportedMaterial, ByVal imported As ImportedSkeletalMesh) As SurfaceMaterial
        ' There are seven texture slots. Slots beyond the material's list stay Nothing, and
        ' out-of-range texture indices become an empty string.
        Dim textures = New String(6) {}
        For slot = 0 To Math.Min(material.Textures.Length, 7) - 1
            Dim texture = material.Textures(slot)
            textures(slot) = If(texture < 0 OrElse texture >= imported.Textures.Count, "", TextureFile(imported, texture))
        Next

        ' Color, metallic and roughness are clamped to 0 to 1 and emission to 0 to 100. The
        ' remaining arguments are fixed for every imported material.
        Return New SurfaceMaterial(
            Vector3.Clamp(material.Color, Vector3.Zero, Vector3.One),
            Math.Clamp(material.Metallic, 0.0F, 1.0F),
            Math.Clamp(material.Roughness, 0.0F, 1.0F),
            Math.Clamp(material.Emission, 0.0F, 100.0F),
            TextureMapping.UV,
            1.0F, 1.0F,
            textures, 0.0F, 1.5F, 0.05F, 0.5F, Nothing, Nothing, 0.0F)
    End Function

    '''<summary>Gets the folder imported textures are written to.</summary>
    Public Shared ReadOnly Property TextureFolder As String
        Get
            ' The folder sits under the per-user local application data folder.
            Return System.IO.Path.Combine(System.Environment.GetFolderPath(System.Environment.SpecialFolder.LocalApplicationData), "BradeZo", "ImportedTextures")
        End Get
    End Property

    ''' <summary>Gets a file path for an imported texture, writing embedded textures to the texture folder when needed.</summary>
    Private Shared Function TextureFile(ByVal imported As ImportedSkeletalMesh, ByVal index As Integer) As String
        Dim texture = imported.Textures(index)
        ' A texture that refers to an external file is returned as that path, without copying it.
        If texture.File IsNot Nothing Then Return texture.File

        ' The folder name is the first 16 hex characters of the SHA-256 hash of the lowercased
        ' source path, so paths that differ only by case share a folder.
        Dim identifier = Convert.ToHexString(SHA256.HashData(Text.Encoding.UTF8.GetBytes(imported.Source.ToLowerInvariant()))).Substring(0, 16)
        Dim folder_path = Path.Combine(TextureFolder, identifier)
        Directory.CreateDirectory(folder_path)

        If texture.Encoded IsNot Nothing Then
            Dim target = Path.Combine(folder_path, $"texture{index}.{texture.Extension}")
            ' Encoded image bytes are written unchanged under their own extension, replacing any
            ' earlier file.
            File.WriteAllBytes(target, texture.Encoded)
            Return target
        Else
            Dim target = Path.Combine(folder_path, $"texture{index}.png")
            ' Raw BGRA pixels are encoded as PNG with a stride of four bytes per pixel. Without
            ' pixel data nothing is written, but the path is still returned.
            If texture.Bgra IsNot Nothing AndAlso texture.Width > 0 AndAlso texture.Height > 0 Then
                Dim encoder As New System.Windows.Media.Imaging.PngBitmapEncoder()
                encoder.Frames.Add(System.Windows.Media.Imaging.BitmapFrame.Create(System.Windows.Media.Imaging.BitmapSource.Create(texture.Width, texture.Height, 96, 96, System.Windows.Media.PixelFormats.Bgra32, Nothing, texture.Bgra, texture.Width * 4)))
                Using stream As New FileStream(target, FileMode.Create, FileAccess.Write)
                    encoder.Save(stream)
                End Using
            End If
            Return target
        End If
    End Function
End Class

End Namespace
