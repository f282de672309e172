Imports System.IO
Imports System.IO.Compression
Imports System.Numerics
Imports System.Text
Imports System.Threading
Imports BradeZo.BradeZo.Core.Scene.SceneGraph
Imports BradeZo.BradeZo.Core.SDF.Evaluation
Imports BradeZo.BradeZo.Utils.Math

Namespace Core.Rendering.Output

    ''' <summary>
    ''' Renders small previews of compiled scenes and material swatches, and encodes them as PNG.
    ''' </summary>
    Public Module PrefabThumbnail

        ''' <summary>Default edge length of the square thumbnail, in pixels.</summary>
        Public Const DefaultSize As Integer = 128

        ' Rays taper from the camera so everything the scene occupies fits inside this vertical half-angle.
        Private ReadOnly HalfAngle As Single = MathF.PI / 12.0F

        ' The fixed direction every thumbnail camera looks along.
        Private ReadOnly Looking As Vector3 = Vector3.Normalize(New Vector3(-1.0F, -0.75F, -1.3F))

        ''' <summary>
        ''' Renders <paramref name="scene"/> framed to its extent into a rows-top, RGBA32 byte array, or returns
        ''' <c>Nothing</c> when the scene has no valid, finite extent.
        ''' </summary>
        Public Function Render(scene As CompiledScene, Optional size As Integer = DefaultSize) As Byte()
            If scene Is Nothing Then Throw New ArgumentNullException(NameOf(scene))
            If size < 8 OrElse size > 1024 Then Throw New ArgumentOutOfRangeException(NameOf(size))

            Dim meshes = PoseMeshes(scene)
            Dim bounds = BoundsOf(scene, meshes)
            If Not bounds.IsValid() OrElse Not bounds.IsFinite Then Return Nothing

            Return Render(scene, meshes, bounds, size)
        End Function

        ''' <summary>The bounds every render of <paramref name="scene"/> frames to — the scene's extent, widened by
        ''' the extent of each mesh it places.</summary>
        Public Function Bounds(scene As CompiledScene) As BoundingBox
            If scene Is Nothing Then Throw New ArgumentNullException(NameOf(scene))

            Return BoundsOf(scene, PoseMeshes(scene))
        End Function

        ' The extent everything is framed to: the scene's bounds (or its loose bounds when those are unusable),
        ' joined with the posed positions of every mesh.
        Private Function BoundsOf(scene As CompiledScene, meshes As List(Of PosedMesh)) As BoundingBox
            Dim bounds = scene.GetBounds()
            If Not bounds.IsValid() OrElse Not bounds.IsFinite Then bounds = scene.LooseBounds
            For Each mesh In meshes
                Dim lower = New Vector3(Single.MaxValue)
                Dim upper = New Vector3(Single.MinValue)
                For Each position In mesh.Positions
                    lower = Vector3.Min(lower, position)
                    upper = Vector3.Max(upper, position)
                Next
                Dim local = New BoundingBox(lower, upper)
                bounds = If(bounds.IsValid() AndAlso bounds.IsFinite, BoundingBox.Union(bounds, local), local)
            Next
            Return bounds
        End Function

        ''' <summary>
        ''' Renders <paramref name="scene"/> framed to <paramref name="bounds"/>, or returns <c>Nothing</c> when
        ''' <paramref name="bounds"/> is not a finite, usable extent.
        ''' </summary>
        Public Function Render(scene As CompiledScene, bounds As BoundingBox, Optional size As Integer = DefaultSize) As Byte()
            If scene Is Nothing Then Throw New ArgumentNullException(NameOf(scene))
            If size < 8 OrElse size > 1024 Then Throw New ArgumentOutOfRangeException(NameOf(size))
            If Not bounds.IsValid() OrElse Not bounds.IsFinite Then Return Nothing

            Return Render(scene, PoseMeshes(scene), bounds, size)
        End Function

        ' Renders the scene, already posed, into a size×size rows-top, RGBA32 byte array, framed to the bounds.
        Private Function Render(scene As CompiledScene, meshes As List(Of PosedMesh), bounds As BoundingBox, size As Integer) As Byte()
            ' The camera looks at the centre of the bounds along the fixed viewing direction.
            Dim centre = (bounds.Min + bounds.Max) * 0.5F
            Dim radius = MathF.Max((bounds.Max - bounds.Min).Length() * 0.5F, 0.0001F)
            Dim right = Vector3.Normalize(Vector3.Cross(Looking, Vector3.UnitY))
            Dim up = Vector3.Cross(right, Looking)
            ' Back the camera off until every corner of the bounds fits inside a slightly narrowed field of view.
            Dim tangent = MathF.Tan(HalfAngle) * 0.92F
            Dim depth = radius
            For corner As Integer = 0 To 7
                Dim local = New Vector3(If((corner And 1) = 0, bounds.Min.X, bounds.Max.X),
                                        If((corner And 2) = 0, bounds.Min.Y, bounds.Max.Y),
                                        If((corner And 4) = 0, bounds.Min.Z, bounds.Max.Z)) - centre
                Dim along = Vector3.Dot(local, Looking)
                depth = MathF.Max(depth, MathF.Max(MathF.Abs(Vector3.Dot(local, right)), MathF.Abs(Vector3.Dot(local, up))) / tangent - along)
            Next
            Dim origin = centre - Looking * depth
            ' A key light from above and beside the viewer.
            Dim light = Vector3.Normalize(-Looking * 0.5F + up * 0.8F - right * 0.45F)

            Dim halfTan = MathF.Tan(HalfAngle)
            Dim colours = Materials(scene)

            ' A coarse 48×48 pre-pass finds the extent of the silhouette on the view plane.
            Dim centreX As Single = 0.0F
            Dim centreY As Single = 0.0F
            Dim minX As Single = Single.PositiveInfinity
            Dim maxX As Single = Single.NegativeInfinity
            Dim minY As Single = Single.PositiveInfinity
            Dim maxY As Single = Single.NegativeInfinity
            Dim lockObject As Object = New Object()
            Parallel.For(0, 48, Sub(row)
                                    For column As Integer = 0 To 47
                                        Dim x = ((column + 0.5F) / 48 * 2 - 1) * halfTan
                                        Dim y = (1.0F - (row + 0.5F) / 48 * 2) * halfTan
                                        If Shade(scene, meshes, colours, origin, Vector3.Normalize(Looking + right * x + up * y), depth - radius, depth + radius, radius, light).W <= 0 Then Continue For

                                        SyncLock lockObject
                                            minX = MathF.Min(minX, x)
                                            maxX = MathF.Max(maxX, x)
                                            minY = MathF.Min(minY, y)
                                            maxY = MathF.Max(maxY, y)
                                        End SyncLock
                                    Next
                                End Sub)

            ' Centre the view on the silhouette and narrow it to the silhouette, with a one-texel margin and ten
            ' percent padding; the view is never widened beyond the initial field of view.
            If minX <= maxX Then
                Dim texel = halfTan / 48
                centreX = (minX + maxX) * 0.5F
                centreY = (minY + maxY) * 0.5F
                halfTan = MathF.Min(halfTan, (MathF.Max(maxX - minX, maxY - minY) * 0.5F + texel) * 1.1F)
            End If

            Dim pixels = New Byte(size * size * 4 - 1) {}
            Parallel.For(0, size, Sub(row)
                                      For column As Integer = 0 To size - 1
                                          Dim sum = Vector4.Zero
                                          For oy As Integer = 0 To 1
                                              For ox As Integer = 0 To 1
                                                  Dim x = centreX + ((column + (ox + 0.5F) / 2) / size * 2 - 1) * halfTan
                                                  Dim y = centreY + (1.0F - (row + (oy + 0.5F) / 2) / size * 2) * halfTan
                                                  Dim direction = Vector3.Normalize(Looking + right * x + up * y)
                                                  sum += Shade(scene, meshes, colours, origin, direction, depth - radius, depth + radius, radius, light)
                                              Next
                                          Next
                                          sum /= 4

                                          ' The four samples are averaged; the colour is divided by the coverage so
                                          ' the silhouette's edges are not darkened by the empty samples.
                                          Dim offset = (row * size + column) * 4
                                          Dim alpha = sum.W
                                          Dim colour = If(alpha > 0, New Vector3(sum.X, sum.Y, sum.Z) / alpha, Vector3.Zero)
                                          pixels(offset) = ToByte(Gamma(colour.X))
                                          pixels(offset + 1) = ToByte(Gamma(colour.Y))
                                          pixels(offset + 2) = ToByte(Gamma(colour.Z))
                                          pixels(offset + 3) = ToByte(alpha)
                                      Next
                                  End Sub)
            Return pixels
        End Function

        ' One ray's colour, or transparent black where nothing was struck. The nearest mesh triangle is found
        ' first; the field is then marched no further than that triangle, and the mesh is shaded if the march misses.
        Private Function Shade(scene As CompiledScene, meshes As List(Of PosedMesh), colours As Dictionary(Of Integer, FieldInstruction),
                               eye As Vector3, direction As Vector3, nearest As Single, farthest As Single, radius As Single,
                               light As Vector3) As Vector4
            Dim reach = farthest

            ' The closest mesh hit shortens the reach of the march.
            Dim hitMesh As PosedMesh = Nothing
            Dim hitTriangle As Integer = -1
            Dim hitU As Single = 0
            Dim hitV As Single = 0
            For Each mesh In meshes
                Dim triangle As Integer
                Dim u As Single
                Dim v As Single
                Dim distance = mesh.Asset.Tree.Trace(mesh.Boxes, mesh.Positions, mesh.Asset.Imported.Triangles, eye, direction, reach, triangle, u, v)
                If triangle >= 0 AndAlso distance < reach Then
                    reach = distance
                    hitMesh = mesh
                    hitTriangle = triangle
                    hitU = u
                    hitV = v
                End If
            Next

            ' The hit threshold and the normal's step scale with the size of the scene.
            Dim margin = radius * 0.0015F
            Dim travelled = MathF.Max(0.0F, nearest)
            For [step] As Integer = 0 To 160
                If travelled > reach Then Exit For
                Dim point = eye + direction * travelled
                Dim sample = scene.Evaluate(point)
                If Not Single.IsFinite(sample.Distance) Then Exit For
                If sample.Distance < margin Then
                    Dim instruction As FieldInstruction = Nothing
                    colours.TryGetValue(sample.PrimitiveId, instruction)
                    Return Lit(SurfaceAt(instruction, point, SurfaceNormal(scene, point, radius * 0.002F)), direction, light)
                End If
                travelled += MathF.Max(sample.Distance, margin * 0.5F)
                If travelled > farthest Then Exit For
            Next

            If hitMesh Is Nothing Then Return Vector4.Zero
            Return Lit(MeshSurfaceAt(hitMesh, hitTriangle, hitU, hitV, direction), direction, light)
        End Function

        ' Ambient, diffuse and specular light with a rim term and emission, from the roughness and metalness a
        ' surface carries — shared by the fields the march finds and the triangles of a mesh.
        Private Function Lit(surface As SurfacePoint, direction As Vector3, light As Vector3) As Vector4
            Dim normal = surface.Normal
            Dim albedo = surface.Albedo
            Dim metal = surface.Metal
            Dim smooth = 1.0F - surface.Rough
            Dim diffuse = MathF.Max(0.0F, Vector3.Dot(normal, light))
            Dim half = Vector3.Normalize(light - direction)
            Dim specular = If(diffuse > 0, (0.04F + 0.9F * smooth * smooth) * MathF.Pow(MathF.Max(0.0F, Vector3.Dot(normal, half)), 2.0F + 200.0F * smooth * smooth), 0.0F)
            Dim reflectance = Vector3.Lerp(Vector3.One, albedo, metal)
            Dim ambient = (0.18F + 0.12F * MathF.Max(0.0F, normal.Y)) * surface.Occlusion
            Dim fresnel = 0.15F * MathF.Pow(1.0F - MathF.Abs(Vector3.Dot(normal, direction)), 3.0F) * surface.Occlusion
            Dim colour = albedo * (1.0F - 0.85F * metal) * (ambient + 0.85F * diffuse) +
                         reflectance * specular + albedo * (0.2F * metal * surface.Occlusion) +
                         New Vector3(fresnel * (1.0F - 0.5F * metal)) + surface.Glow
            Return New Vector4(Vector3.Clamp(colour, Vector3.Zero, Vector3.One), 1)
        End Function

        ' Central differences of the composite field. A degenerate gradient falls back to facing the camera.
        Private Function SurfaceNormal(scene As CompiledScene, point As Vector3, h As Single) As Vector3
            Dim dx = scene.Evaluate(point + New Vector3(h, 0, 0)).Distance - scene.Evaluate(point - New Vector3(h, 0, 0)).Distance
            Dim dy = scene.Evaluate(point + New Vector3(0, h, 0)).Distance - scene.Evaluate(point - New Vector3(0, h, 0)).Distance
            Dim dz = scene.Evaluate(point + New Vector3(0, 0, h)).Distance - scene.Evaluate(point - New Vector3(0, 0, h)).Distance
            Dim gradient = New Vector3(dx, dy, dz)
            Return If(gradient.LengthSquared() > 0 AndAlso Single.IsFinite(gradient.LengthSquared()), Vector3.Normalize(gradient), -Looking)
        End Function

        ' The material of the field that was hit, with its texture maps sampled through the instruction's
        ' texture projection.
        Private Function SurfaceAt(instruction As FieldInstruction, point As Vector3, normal As Vector3) As SurfacePoint
            Dim material = If(instruction Is Nothing, SurfaceMaterial.Default, instruction.Material)
            Dim surface As New SurfacePoint With {
                .Albedo = Linear3(material.Color),
                .Metal = Math.Clamp(material.Metallic, 0.0F, 1.0F),
                .Rough = Math.Clamp(material.Roughness, 0.04F, 1.0F),
                .Occlusion = 1.0F,
                .Normal = normal
            }
            Dim emissive = surface.Albedo
            If instruction IsNot Nothing AndAlso material.HasMaps Then
                Dim projection = instruction.TextureProjection
                Dim position = Vector3.Transform(point, projection)
                Dim projectedNormal = Vector3.TransformNormal(normal, projection)
                Dim textureNormal = If(projectedNormal.LengthSquared() > 0, Vector3.Normalize(projectedNormal), Vector3.UnitY)
                Dim mapping As Integer = CByte(material.Mapping)
                Dim tiling = material.Tiling
                Dim sampleMapped = Function(slot As TextureSlot) As Vector4?
                                       Dim image = MaterialImage.Load(material.Map(slot))
                                       Return If(image Is Nothing, Nothing, CType(image.SampleMapped(position, textureNormal, mapping, tiling, material.Place), Vector4?))
                                   End Function
                Dim sampled = sampleMapped(TextureSlot.Albedo)
                If sampled IsNot Nothing Then surface.Albedo *= Linear3(New Vector3(sampled.Value.X, sampled.Value.Y, sampled.Value.Z))
                sampled = sampleMapped(TextureSlot.Roughness)
                If sampled IsNot Nothing Then surface.Rough = Math.Clamp(surface.Rough * sampled.Value.Y, 0.04F, 1.0F)
                sampled = sampleMapped(TextureSlot.Metallic)
                If sampled IsNot Nothing Then surface.Metal *= sampled.Value.Z
                sampled = sampleMapped(TextureSlot.Occlusion)
                If sampled IsNot Nothing Then surface.Occlusion = sampled.Value.X
                If material.Emission > 0 Then
                    sampled = sampleMapped(TextureSlot.Emissive)
                    If sampled IsNot Nothing Then emissive = Linear3(New Vector3(sampled.Value.X, sampled.Value.Y, sampled.Value.Z))
                End If
                If material.NormalStrength > 0 Then
                    Dim image = MaterialImage.Load(material.Map(TextureSlot.Normal))
                    If image IsNot Nothing Then
                        Dim world = Vector3.TransformNormal(image.Bend(position, textureNormal, mapping, tiling, material.NormalStrength, material.Place), Matrix4x4.Transpose(projection))
                        If world.LengthSquared() > 0 Then surface.Normal = Vector3.Normalize(world)
                    End If
                End If
            End If
            surface.Glow = emissive * MathF.Max(0.0F, material.Emission)
            Return surface
        End Function

        ' Loads each mesh the scene places, skins it to its placement, optionally smooths its normals, fits its
        ' bounding volume hierarchy and resolves its materials, overrides first.
        Private Function PoseMeshes(scene As CompiledScene) As List(Of PosedMesh)
            Dim meshes As New List(Of PosedMesh)()
            For Each placed In scene.Meshes
                Dim asset = MeshAsset.TryLoad(placed.Source)
                If asset Is Nothing OrElse asset.TriangleCount = 0 Then Continue For

                Dim posed As New PosedMesh With {.Asset = asset}
                asset.Skin(placed.World, placed.JointDeltas, posed.Positions, posed.Normals)
                If placed.SmoothAngle > 0 Then asset.SmoothNormals(posed.Positions, placed.SmoothAngle, posed.Normals)
                posed.Boxes = asset.Tree.Fitted(posed.Positions, asset.Imported.Triangles)
                Dim materialOverrides = If(placed.Materials, Array.Empty(Of SurfaceMaterial)())
                posed.Materials = Enumerable.Range(0, asset.Materials.Length).Select(Function(slot) If(slot < materialOverrides.Length AndAlso materialOverrides(slot) IsNot Nothing, materialOverrides(slot), asset.Materials(slot))).ToArray()
                meshes.Add(posed)
            Next
            Return meshes
        End Function

        ' Surface of the triangle a mesh ray struck — the barycentrics interpolate its normal and texture
        ' coordinates, and the triangle's material slot sets how it looks.
        Private Function MeshSurfaceAt(posed As PosedMesh, triangle As Integer, u As Single, v As Single, direction As Vector3) As SurfacePoint
            Dim imported = posed.Asset.Imported
            Dim vertexA = imported.Triangles(3 * triangle)
            Dim vertexB = imported.Triangles(3 * triangle + 1)
            Dim vertexC = imported.Triangles(3 * triangle + 2)
            Dim w = 1.0F - u - v

            Dim normal = posed.Normals(vertexA) * w + posed.Normals(vertexB) * u + posed.Normals(vertexC) * v
            If normal.LengthSquared() < 1.0E-12F OrElse Not Single.IsFinite(normal.LengthSquared()) Then normal = Vector3.Cross(posed.Positions(vertexB) - posed.Positions(vertexA), posed.Positions(vertexC) - posed.Positions(vertexA))
            normal = If(normal.LengthSquared() > 0, Vector3.Normalize(normal), -direction)
            If Vector3.Dot(normal, direction) > 0 Then normal = -normal

            Dim baseUv = If(imported.Uvs.Length = imported.Positions.Length, imported.Uvs(vertexA) * w + imported.Uvs(vertexB) * u + imported.Uvs(vertexC) * v, Vector2.Zero)
            Dim slot = imported.TriangleMaterials(triangle)
            Dim material = If(slot >= 0 AndAlso slot < posed.Materials.Length, posed.Materials(slot), SurfaceMaterial.Default)

            Dim surface As New SurfacePoint With {
                .Albedo = Linear3(material.Color),
                .Metal = Math.Clamp(material.Metallic, 0.0F, 1.0F),
                .Rough = Math.Clamp(material.Roughness, 0.04F, 1.0F),
                .Occlusion = 1.0F,
                .Normal = normal
            }
            Dim emissive = surface.Albedo

            ' Texture maps are sampled at the tiled coordinates; meshes get no normal map here.
            If material.HasMaps Then
                Dim uv = baseUv * material.Tiling
                Dim sampleUv = Function(which As TextureSlot) As Vector4?
                                   Dim image = MaterialImage.Load(material.Map(which))
                                   Return If(image Is Nothing, Nothing, CType(image.SampleUv(uv, material.Place), Vector4?))
                               End Function
                Dim sampled = sampleUv(TextureSlot.Albedo)
                If sampled IsNot Nothing Then surface.Albedo *= Linear3(New Vector3(sampled.Value.X, sampled.Value.Y, sampled.Value.Z))
                sampled = sampleUv(TextureSlot.Roughness)
                If sampled IsNot Nothing Then surface.Rough = Math.Clamp(surface.Rough * sampled.Value.Y, 0.04F, 1.0F)
                sampled = sampleUv(TextureSlot.Metallic)
                If sampled IsNot Nothing Then surface.Metal *= sampled.Value.Z
                sampled = sampleUv(TextureSlot.Occlusion)
                If sampled IsNot Nothing Then surface.Occlusion = sampled.Value.X
                If material.Emission > 0 Then
                    sampled = sampleUv(TextureSlot.Emissive)
                    If sampled IsNot Nothing Then emissive = Linear3(New Vector3(sampled.Value.X, sampled.Value.Y, sampled.Value.Z))
                End If
            End If

            surface.Glow = emissive * MathF.Max(0.0F, material.Emission)
            Return surface
        End Function

        ' Converts a gamma-encoded colour to linear.
        Private Function Linear3(colour As Vector3) As Vector3
            Return New Vector3(Linear(colour.X), Linear(colour.Y), Linear(colour.Z))
        End Function

        ' The first primitive instruction drawn for each primitive id supplies the material of the surface it owns.
        Private Function Materials(scene As CompiledScene) As Dictionary(Of Integer, FieldInstruction)
            Dim owners As New Dictionary(Of Integer, FieldInstruction)()
            For Each instruction In scene.Instructions
                If instruction.IsOperation OrElse instruction.Domain <> DomainKind.None OrElse
                        instruction.PrimitiveId < 0 OrElse owners.ContainsKey(instruction.PrimitiveId) Then Continue For

                owners.Add(instruction.PrimitiveId, instruction)
            Next
            Return owners
        End Function

        Private Function Linear(value As Single) As Single
            Return MathF.Pow(Math.Clamp(value, 0.0F, 1.0F), 2.2F)
        End Function

        ''' <summary>
        ''' Renders a small shaded sphere wearing <paramref name="material"/>, so the editor can show a material
        ''' preset as the thing it becomes rather than a name. Returns the same rows-top RGBA32 layout as the prefab
        ''' thumbnails.
        ''' </summary>
        Public Function MaterialSwatch(material As SurfaceMaterial, Optional size As Integer = DefaultSize) As Byte()
            Dim sphere = New SceneNode("Swatch") With {
                .Primitive = SceneNode.PrimitiveType.Sphere,
                .PrimitiveParameters = New Single() {1.0F},
                .Material = material
            }
            Return Render(SceneCompiler.Compile({sphere}, CancellationToken.None), size)
        End Function

        ' Encodes a linear value for display with a gamma of 2.2.
        Private Function Gamma(value As Single) As Single
            Return MathF.Pow(Math.Clamp(value, 0.0F, 1.0F), 1.0F / 2.2F)
        End Function

        Private Function ToByte(value As Single) As Byte
            Return CByte(Math.Clamp(CInt(MathF.Round(value * 255.0F)), 0, 255))
        End Function

        ''' <summary>
        ''' Encodes a rows-top RGBA32 byte array as a minimal PNG, using only the standard library.
        ''' </summary>
        Public Function EncodePng(rgba As Byte(), width As Integer, height As Integer) As Byte()
            If rgba Is Nothing OrElse width <= 0 OrElse height <= 0 OrElse rgba.Length <> width * height * 4 Then
                Throw New ArgumentException("The picture does not match its size.")
            End If

            Using stream As New MemoryStream()
                stream.Write(New Byte() {137, 80, 78, 71, 13, 10, 26, 10}, 0, 8)

                ' Colour type 6 — truecolour with alpha — at eight bits per channel.
                Dim header = New Byte(12) {}
                WriteBigEndian(header, 0, CUInt(width))
                WriteBigEndian(header, 4, CUInt(height))
                header(8) = 8
                header(9) = 6
                WriteChunk(stream, "IHDR", header.Take(13).ToArray())

                ' Every scan line uses filter type 0 (None).
                Using compressed As New MemoryStream()
                    Using zlib As New ZLibStream(compressed, CompressionLevel.Optimal, True)
                        For row As Integer = 0 To height - 1
                            zlib.WriteByte(0)
                            zlib.Write(rgba, row * width * 4, width * 4)
                        Next
                    End Using
                    WriteChunk(stream, "IDAT", compressed.ToArray())
                End Using

                WriteChunk(stream, "IEND", Array.Empty(Of Byte)())
                Return stream.ToArray()
            End Using
        End Function

        Private Sub WriteChunk(output As Stream, kind As String, data As Byte())
            Dim length = New Byte(3) {}
            WriteBigEndian(length, 0, CUInt(data.Length))
            output.Write(length, 0, 4)

            Dim payload = Encoding.ASCII.GetBytes(kind).Concat(data).ToArray()
            output.Write(payload, 0, payload.Length)

            Dim checksum = New Byte(3) {}
            WriteBigEndian(checksum, 0, Crc32(payload))
            output.Write(checksum, 0, 4)
        End Sub

        Private Sub WriteBigEndian(buffer As Byte(), offset As Integer, value As UInt32)
            buffer(offset) = CByte((value >> 24) And &HFFUI)
            buffer(offset + 1) = CByte((value >> 16) And &HFFUI)
            buffer(offset + 2) = CByte((value >> 8) And &HFFUI)
            buffer(offset + 3) = CByte(value And &HFFUI)
        End Sub

        Private Function Crc32(data As Byte()) As UInt32
            Dim crc = UInt32.MaxValue
            For Each value In data
                crc = crc Xor value
                For bit As Integer = 0 To 7
                    crc = If((crc And 1UI) <> 0UI, (crc >> 1) Xor &HEDB88320UI, crc >> 1)
                Next
            Next
            Return crc Xor UInt32.MaxValue
        End Function

        ' A mesh posed once per render so that every ray can reuse it.
        Private NotInheritable Class PosedMesh
            Public Asset As MeshAsset
            Public Positions As Vector3()
            Public Normals As Vector3()
            Public Boxes As MeshBvh.BvhNode()
            Public Materials As SurfaceMaterial()
        End Class

        Private Structure SurfacePoint
            Public Albedo As Vector3
            Public Metal As Single
            Public Rough As Single
            Public Occlusion As Single
            Public Glow As Vector3
            Public Normal As Vector3
        End Structure

    End Module

End Namespace
