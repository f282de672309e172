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

            Animation* animation = (Animation*)scene->MAnimations[0];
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
