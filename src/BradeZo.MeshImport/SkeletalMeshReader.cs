using System.Numerics;
using System.Text;
using Silk.NET.Assimp;
using File = System.IO.File;

namespace BradeZo.MeshImport;

/// <summary>
/// A bone as the source file described it.
/// </summary>
public sealed class ImportedJoint
{
    public string Name { get; init; } = "";

    /// <summary>Index of the parent joint, or -1 for the root.</summary>
    public int Parent { get; init; } = -1;

    /// <summary>The joint's rest transform, in row-vector form.</summary>
    public Matrix4x4 RestWorld { get; init; } = Matrix4x4.Identity;
}

/// <summary>
/// One joint bind.
/// </summary>
public sealed class ImportedInfluence
{
    public int Joint { get; init; } = -1;

    /// <summary>
    /// Inverse bind pose, row-vector form.
    /// </summary>
    public Matrix4x4 Bind { get; init; } = Matrix4x4.Identity;
}

/// <summary>
/// An image used by the model.
/// </summary>
public sealed class ImportedTexture
{
    /// <summary>The file name the model refers to this image by.</summary>
    public string File { get; init; }

    /// <summary>The image file as the model stored it.</summary>
    public byte[] Encoded { get; init; }

    /// <summary>Pixel width, when the image was stored decoded.</summary>
    public int Width { get; init; }

    public int Height { get; init; }

    /// <summary>BGRA pixel data, present when the image was stored decoded.</summary>
    public byte[] Bgra { get; init; }

    /// <summary>The file name's extension, for writing the image back out.</summary>
    public string Extension { get; init; } = "png";
}

/// <summary>
/// A surface's material.
/// </summary>
public sealed class ImportedMaterial
{
    /// <summary>The material's name as the source authored it.</summary>
    public string Name { get; init; } = "";

    /// <summary>Base colour.</summary>
    public Vector3 Color { get; set; } = new(0.8f);

    public float Metallic { get; set; }

    public float Roughness { get; set; } = 0.6f;

    public float Emission { get; set; }

    /// <summary>
    /// Index into <see cref="ImportedSkeletalMesh.Textures"/> for each texture
    /// slot, or -1 when the material does not use that slot.
    /// </summary>
    public int[] Textures { get; } = { -1, -1, -1, -1, -1, -1 };
}

/// <summary>
/// A skeletal mesh as the source file described it, before anything about the
/// renderer or the engine's own asset types.
/// </summary>
public sealed class ImportedSkeletalMesh
{
    public Vector3[] Positions { get; init; } = Array.Empty<Vector3>();

    public Vector3[] Normals { get; init; } = Array.Empty<Vector3>();

    public Vector2[] Uvs { get; init; } = Array.Empty<Vector2>();

    /// <summary>
    /// The joints bound to each vertex, as indices into <see cref="Joints"/>.
    /// </summary>
    public int[] VertexInfluences { get; init; } = Array.Empty<int>();

    /// <summary>
    /// Weight of each joint influence in <see cref="VertexInfluences"/>.
    /// </summary>
    public float[] VertexWeights { get; init; } = Array.Empty<float>();

    public int[] Triangles { get; init; } = Array.Empty<int>();

    public int[] TriangleMaterials { get; init; } = Array.Empty<int>();

    public List<ImportedJoint> Joints { get; } = new();

    public List<ImportedInfluence> Influences { get; } = new();

    public List<ImportedMaterial> Materials { get; } = new();

    public List<ImportedTexture> Textures { get; } = new();

    /// <summary>The file's embedded animation, when it carried one with playable joints.</summary>
    public ImportedClip? Clip { get; set; }

    /// <summary>Path of the file this was read from.</summary>
    public string Source { get; init; } = "";

    /// <summary>
    /// Model units per source unit, reported rather than hidden.
    /// </summary>
    public float UnitScale { get; init; } = 1f;
}

/// <summary>
/// Reads a skeletal mesh or an animation from a file on disk.
/// </summary>
public static partial class SkeletalMeshReader
{
    /// <summary>
    /// Joint influences kept per vertex.
    /// </summary>
    private const int MaxInfluencesPerVertex = 4;

    public static unsafe ImportedSkeletalMesh Read(string path, float clipFramesPerSecond = 30f)
    {
        if (string.IsNullOrWhiteSpace(path))
        {
            throw new ArgumentException("A file to import is needed.", nameof(path));
        }

        if (!File.Exists(path))
        {
            throw new FileNotFoundException("The file to import was not found.", path);
        }

        Assimp assimp = Assimp.GetApi();
        uint flags = (uint)(PostProcessSteps.JoinIdenticalVertices
            | PostProcessSteps.Triangulate
            | PostProcessSteps.GenerateSmoothNormals
            | PostProcessSteps.LimitBoneWeights
            | PostProcessSteps.ValidateDataStructure
            | PostProcessSteps.SortByPrimitiveType
            | PostProcessSteps.FlipUVs);

        Scene* scene = assimp.ImportFile(path, flags);
        if (scene is null || scene->MRootNode is null)
        {
            throw new InvalidDataException("The model could not be read: " + assimp.GetErrorStringS());
        }

        try
        {
            return Convert(assimp, scene, path, clipFramesPerSecond);
        }
        finally
        {
            assimp.ReleaseImport(scene);
        }
    }

    /// <summary>
    /// Reads a file's first animation alone, sampled at a fixed rate into
    /// world-space matrices for every node of the file's own hierarchy.
    /// </summary>
    public static unsafe ImportedAnimation ReadAnimation(string path, float framesPerSecond = 30f)
    {
        if (string.IsNullOrWhiteSpace(path))
        {
            throw new ArgumentException("A file to import is needed.", nameof(path));
        }

        if (!File.Exists(path))
        {
            throw new FileNotFoundException("The file to import was not found.", path);
        }

        Assimp assimp = Assimp.GetApi();
        uint flags = (uint)PostProcessSteps.ValidateDataStructure;

        Scene* scene = assimp.ImportFile(path, flags);
        if (scene is null || scene->MRootNode is null)
        {
            throw new InvalidDataException("The animation could not be read: " + assimp.GetErrorStringS());
        }

        try
        {
            List<NodeInfo> nodes = Nodes(scene);
            if (scene->MNumAnimations == 0)
            {
                throw new InvalidDataException("The file holds no animation.");
            }

            Animation* animation = scene->MAnimations[0];
            double ticks = animation->MTicksPerSecond > 0 ? animation->MTicksPerSecond : 25;
            float duration = (float)(animation->MDuration / ticks);
            if (!float.IsFinite(duration) || duration <= 0f)
            {
                throw new InvalidDataException("The file's animation has no length.");
            }

            float fps = Math.Clamp(framesPerSecond, 1f, 240f);
            Dictionary<int, nint> channels = Channels(animation, nodes);

            int frameCount = Math.Max(2, (int)MathF.Ceiling(duration * fps) + 1);
            Matrix4x4[][] frames = new Matrix4x4[frameCount][];
            for (int frame = 0; frame < frameCount; frame++)
            {
                double time = Math.Min((double)frame / fps, duration) * ticks;
                frames[frame] = Pose(nodes, channels, time);
            }

            return new ImportedAnimation
            {
                Source = Path.GetFullPath(path),
                Name = Text(animation->MName),
                Duration = duration,
                FramesPerSecond = fps,
                UnitScale = UnitScale(scene, path),
                NodeNames = nodes.Select(node => node.Name).ToArray(),
                NodeParents = nodes.Select(node => node.Parent).ToArray(),
                RestWorld = nodes.Select(node => node.Global).ToArray(),
                Frames = frames,
            };
        }
        finally
        {
            assimp.ReleaseImport(scene);
        }
    }

    /// <summary>
    /// The texture types read into each of <see cref="ImportedMaterial.Textures"/>' slots, in
    /// order: albedo, normal, roughness, metallic, occlusion, emissive. glTF's occlusion image
    /// arrives as a lightmap.
    /// </summary>
    private static readonly TextureType[][] TextureSlots =
    {
        new[] { TextureType.BaseColor, TextureType.Diffuse },
        new[] { TextureType.Normals, TextureType.NormalCamera },
        new[] { TextureType.DiffuseRoughness },
        new[] { TextureType.Metalness },
        new[] { TextureType.AmbientOcclusion, TextureType.Lightmap },
        new[] { TextureType.EmissionColor, TextureType.Emissive },
    };

    /// <summary>
    /// Gathers every mesh the hierarchy places into one vertex list. The joints are the nodes the
    /// meshes' bones name, in hierarchy order so each parent comes before its children. Each
    /// vertex keeps up to <see cref="MaxInfluencesPerVertex"/> influences; a vertex no bone
    /// weights, as in a mesh without bones, follows its node rigidly, carried by the nearest joint
    /// above that node when there is one.
    /// </summary>
    private static unsafe ImportedSkeletalMesh Convert(Assimp assimp, Scene* scene, string path, float clipFramesPerSecond)
    {
        List<NodeInfo> nodes = Nodes(scene);
        ImportedSkeletalMesh parts = new();

        HashSet<string> boneNames = new();
        for (uint index = 0; index < scene->MNumMeshes; index++)
        {
            Mesh* mesh = scene->MMeshes[index];
            for (uint bone = 0; bone < mesh->MNumBones; bone++)
            {
                boneNames.Add(Text(mesh->MBones[bone]->MName));
            }
        }

        Dictionary<int, int> jointOf = new();
        Dictionary<string, int> jointNamed = new();
        for (int node = 0; node < nodes.Count; node++)
        {
            if (!boneNames.Contains(nodes[node].Name) || !jointNamed.TryAdd(nodes[node].Name, parts.Joints.Count))
            {
                continue;
            }

            jointOf[node] = parts.Joints.Count;
            parts.Joints.Add(new ImportedJoint
            {
                Name = nodes[node].Name,
                Parent = JointAbove(nodes, jointOf, nodes[node].Parent),
                RestWorld = nodes[node].Global,
            });
        }

        List<Vector3> positions = new();
        List<Vector3> normals = new();
        List<Vector2> uvs = new();
        List<int> influences = new();
        List<float> weights = new();
        List<int> triangles = new();
        List<int> triangleMaterials = new();

        for (int node = 0; node < nodes.Count; node++)
        {
            Node* owner = nodes[node].Node;
            for (uint slot = 0; slot < owner->MNumMeshes; slot++)
            {
                Mesh* mesh = scene->MMeshes[owner->MMeshes[slot]];

                // Points and lines have no surface; SortByPrimitiveType put them in meshes of their own.
                if ((mesh->MPrimitiveTypes & 4u) == 0)
                {
                    continue;
                }

                int first = positions.Count;
                Vector3* uv = (Vector3*)mesh->MTextureCoords[0];
                for (uint vertex = 0; vertex < mesh->MNumVertices; vertex++)
                {
                    positions.Add(mesh->MVertices[vertex]);
                    normals.Add(mesh->MNormals is null ? Vector3.UnitY : mesh->MNormals[vertex]);
                    uvs.Add(uv is null ? Vector2.Zero : new Vector2(uv[vertex].X, uv[vertex].Y));
                    for (int influence = 0; influence < MaxInfluencesPerVertex; influence++)
                    {
                        influences.Add(0);
                        weights.Add(0f);
                    }
                }

                int[] filled = new int[mesh->MNumVertices];
                for (uint index = 0; index < mesh->MNumBones; index++)
                {
                    Bone* bone = mesh->MBones[index];
                    int influence = parts.Influences.Count;
                    parts.Influences.Add(new ImportedInfluence
                    {
                        Joint = jointNamed.GetValueOrDefault(Text(bone->MName), -1),
                        Bind = Rows(bone->MOffsetMatrix),
                    });

                    for (uint weight = 0; weight < bone->MNumWeights; weight++)
                    {
                        VertexWeight bound = bone->MWeights[weight];
                        if (bound.MWeight <= 0f || filled[bound.MVertexId] == MaxInfluencesPerVertex)
                        {
                            continue;
                        }

                        int at = MaxInfluencesPerVertex * (first + (int)bound.MVertexId) + filled[bound.MVertexId]++;
                        influences[at] = influence;
                        weights[at] = bound.MWeight;
                    }
                }

                int rigid = -1;
                for (int vertex = 0; vertex < filled.Length; vertex++)
                {
                    if (filled[vertex] > 0)
                    {
                        continue;
                    }

                    if (rigid < 0)
                    {
                        rigid = parts.Influences.Count;
                        int joint = JointAbove(nodes, jointOf, node);
                        Matrix4x4 bind = nodes[node].Global;
                        if (joint >= 0 && Matrix4x4.Invert(parts.Joints[joint].RestWorld, out Matrix4x4 inverse))
                        {
                            bind *= inverse;
                        }

                        parts.Influences.Add(new ImportedInfluence { Joint = joint, Bind = bind });
                    }

                    influences[MaxInfluencesPerVertex * (first + vertex)] = rigid;
                    weights[MaxInfluencesPerVertex * (first + vertex)] = 1f;
                }

                for (uint face = 0; face < mesh->MNumFaces; face++)
                {
                    Face corners = mesh->MFaces[face];
                    if (corners.MNumIndices != 3)
                    {
                        continue;
                    }

                    for (int corner = 0; corner < 3; corner++)
                    {
                        triangles.Add(first + (int)corners.MIndices[corner]);
                    }

                    triangleMaterials.Add((int)mesh->MMaterialIndex);
                }
            }
        }

        Dictionary<string, int> textureOf = new();
        for (uint index = 0; index < scene->MNumMaterials; index++)
        {
            parts.Materials.Add(ReadMaterial(assimp, scene, scene->MMaterials[index], path, textureOf, parts.Textures));
        }

        parts.Clip = ReadClip(scene, nodes, jointOf, clipFramesPerSecond);

        return new ImportedSkeletalMesh
        {
            Positions = positions.ToArray(),
            Normals = normals.ToArray(),
            Uvs = uvs.ToArray(),
            VertexInfluences = influences.ToArray(),
            VertexWeights = weights.ToArray(),
            Triangles = triangles.ToArray(),
            TriangleMaterials = triangleMaterials.ToArray(),
            Source = Path.GetFullPath(path),
            UnitScale = UnitScale(scene, path),
        }.With(parts);
    }

    /// <summary>The joint at or nearest above a node, or -1 when no joint is there.</summary>
    private static int JointAbove(List<NodeInfo> nodes, Dictionary<int, int> jointOf, int node)
    {
        while (node >= 0 && !jointOf.ContainsKey(node))
        {
            node = nodes[node].Parent;
        }

        return node < 0 ? -1 : jointOf[node];
    }

    private static unsafe ImportedMaterial ReadMaterial(
        Assimp assimp,
        Scene* scene,
        Material* source,
        string path,
        Dictionary<string, int> textureOf,
        List<ImportedTexture> textures)
    {
        AssimpString text;
        Vector4 color;
        float value;
        uint one = 1;

        ImportedMaterial material = new()
        {
            Name = assimp.GetMaterialString(source, "?mat.name", 0, 0, &text) == Return.Success ? Text(text) : "",
        };

        if (assimp.GetMaterialColor(source, "$clr.base", 0, 0, &color) == Return.Success
            || assimp.GetMaterialColor(source, "$clr.diffuse", 0, 0, &color) == Return.Success)
        {
            material.Color = new Vector3(color.X, color.Y, color.Z);
        }

        if (assimp.GetMaterialFloatArray(source, "$mat.metallicFactor", 0, 0, &value, &one) == Return.Success)
        {
            material.Metallic = value;
        }

        if (assimp.GetMaterialFloatArray(source, "$mat.roughnessFactor", 0, 0, &value, &one) == Return.Success)
        {
            material.Roughness = value;
        }

        if (assimp.GetMaterialColor(source, "$clr.emissive", 0, 0, &color) == Return.Success)
        {
            material.Emission = MathF.Max(color.X, MathF.Max(color.Y, color.Z));
        }

        for (int slot = 0; slot < TextureSlots.Length; slot++)
        {
            foreach (TextureType type in TextureSlots[slot])
            {
                if (assimp.GetMaterialTexture(source, type, 0, &text, null, null, null, null, null, null) == Return.Success)
                {
                    material.Textures[slot] = TextureIndex(scene, Text(text), path, textureOf, textures);
                    break;
                }
            }
        }

        return material;
    }

    /// <summary>
    /// Index of an image the model refers to, read once per name. "*2" names the scene's third
    /// embedded image, as does the file name an embedded image carries; any other name is a file
    /// beside the model.
    /// </summary>
    private static unsafe int TextureIndex(
        Scene* scene,
        string file,
        string path,
        Dictionary<string, int> textureOf,
        List<ImportedTexture> textures)
    {
        if (textureOf.TryGetValue(file, out int known))
        {
            return known;
        }

        int embedded = file.StartsWith('*') && int.TryParse(file.AsSpan(1), out int number) ? number : -1;
        for (uint index = 0; embedded < 0 && index < scene->MNumTextures; index++)
        {
            if (Path.GetFileName(Text(scene->MTextures[index]->MFilename)) == Path.GetFileName(file))
            {
                embedded = (int)index;
            }
        }

        ImportedTexture texture;
        if (embedded >= 0 && embedded < scene->MNumTextures)
        {
            Texture* image = scene->MTextures[embedded];
            string hint = new((sbyte*)image->AchFormatHint);
            texture = image->MHeight == 0
                ? new ImportedTexture
                {
                    Encoded = new ReadOnlySpan<byte>(image->PcData, (int)image->MWidth).ToArray(),
                    Extension = hint.Length > 0 ? hint : "png",
                }
                : new ImportedTexture
                {
                    Width = (int)image->MWidth,
                    Height = (int)image->MHeight,
                    Bgra = new ReadOnlySpan<byte>(image->PcData, (int)(image->MWidth * image->MHeight * 4)).ToArray(),
                };
        }
        else
        {
            texture = new ImportedTexture
            {
                File = Path.GetFullPath(Path.Combine(Path.GetDirectoryName(Path.GetFullPath(path))!, file)),
            };
        }

        textureOf[file] = textures.Count;
        textures.Add(texture);
        return textures.Count - 1;
    }

    private static unsafe string Text(AssimpString value)
    {
        int characters = (int)Math.Min(value.Length, 1024u);
        return Encoding.UTF8.GetString(value.Data, characters);
    }

    /// <summary>
    /// Assimp stores matrices column-major (translation in the last column);
    /// the rest of this codebase follows the row-vector convention where it
    /// lives in the last row. Transposing once at the boundary is what lets
    /// every caller multiply in this codebase's own order.
    /// </summary>
    private static Matrix4x4 Rows(Matrix4x4 assimp) => Matrix4x4.Transpose(assimp);

    private static ImportedSkeletalMesh With(this ImportedSkeletalMesh target, ImportedSkeletalMesh source)
    {
        target.Joints.AddRange(source.Joints);
        target.Influences.AddRange(source.Influences);
        target.Materials.AddRange(source.Materials);
        target.Textures.AddRange(source.Textures);
        target.Clip = source.Clip;
        return target;
    }

    /// <summary>
    /// Only FBX files carry a unit scale; they are authored in centimetres
    /// unless their metadata says otherwise.
    /// </summary>
    private static unsafe float UnitScale(Scene* scene, string path)
    {
        if (!Path.GetExtension(path).Equals(".fbx", StringComparison.OrdinalIgnoreCase))
        {
            return 1f;
        }

        Metadata* metadata = scene->MMetaData;
        if (metadata is null)
        {
            return 0.01f;
        }

        for (uint index = 0; index < metadata->MNumProperties; index++)
        {
            if (Text(metadata->MKeys[index]) != "UnitScaleFactor")
            {
                continue;
            }

            MetadataEntry entry = metadata->MValues[index];
            double factor = entry.MType switch
            {
                MetadataType.Float => *(float*)entry.MData,
                MetadataType.Double => *(double*)entry.MData,
                _ => 1d,
            };

            if (double.IsFinite(factor) && factor > 0d)
            {
                return (float)(factor * 0.01);
            }
        }

        return 0.01f;
    }
}
