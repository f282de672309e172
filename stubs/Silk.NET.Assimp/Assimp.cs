// Replacement for the Silk.NET.Assimp package, which no registry serves: a minimal P/Invoke onto
// Debian's libassimp.so.5 (assimp 5.2.5), written from this project's calls. Only the members
// BradeZo.MeshImport uses; the structs follow the layouts of assimp 5.2.5's C headers.
using System;
using System.Numerics;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace Silk.NET.Assimp;

public sealed unsafe class Assimp
{
    private const string Library = "libassimp.so.5";

    private static readonly Assimp Api = new();

    public static Assimp GetApi() => Api;

    public Scene* ImportFile(string pFile, uint pFlags) => aiImportFile(pFile, pFlags);

    public void ReleaseImport(Scene* pScene) => aiReleaseImport(pScene);

    public string GetErrorStringS() => Marshal.PtrToStringUTF8(aiGetErrorString()) ?? "";

    public Return GetMaterialString(Material* pMat, string pKey, uint type, uint index, AssimpString* pOut)
        => aiGetMaterialString(pMat, pKey, type, index, pOut);

    public Return GetMaterialColor(Material* pMat, string pKey, uint type, uint index, Vector4* pOut)
        => aiGetMaterialColor(pMat, pKey, type, index, pOut);

    public Return GetMaterialFloatArray(Material* pMat, string pKey, uint type, uint index, float* pOut, uint* pMax)
        => aiGetMaterialFloatArray(pMat, pKey, type, index, pOut, pMax);

    public Return GetMaterialTexture(Material* mat, TextureType type, uint index, AssimpString* path,
        uint* mapping, uint* uvindex, float* blend, uint* op, uint* mapmode, uint* flags)
        => aiGetMaterialTexture(mat, type, index, path, mapping, uvindex, blend, op, mapmode, flags);

    [DllImport(Library)]
    private static extern Scene* aiImportFile([MarshalAs(UnmanagedType.LPUTF8Str)] string file, uint flags);

    [DllImport(Library)]
    private static extern void aiReleaseImport(Scene* scene);

    [DllImport(Library)]
    private static extern nint aiGetErrorString();

    [DllImport(Library)]
    private static extern Return aiGetMaterialString(Material* material, [MarshalAs(UnmanagedType.LPUTF8Str)] string key, uint type, uint index, AssimpString* value);

    [DllImport(Library)]
    private static extern Return aiGetMaterialColor(Material* material, [MarshalAs(UnmanagedType.LPUTF8Str)] string key, uint type, uint index, Vector4* value);

    [DllImport(Library)]
    private static extern Return aiGetMaterialFloatArray(Material* material, [MarshalAs(UnmanagedType.LPUTF8Str)] string key, uint type, uint index, float* value, uint* count);

    [DllImport(Library)]
    private static extern Return aiGetMaterialTexture(Material* material, TextureType type, uint index, AssimpString* path,
        uint* mapping, uint* uvIndex, float* blend, uint* op, uint* mapMode, uint* flags);
}

[Flags]
public enum PostProcessSteps : uint
{
    JoinIdenticalVertices = 0x2,
    Triangulate = 0x8,
    GenerateSmoothNormals = 0x40,
    LimitBoneWeights = 0x200,
    ValidateDataStructure = 0x400,
    SortByPrimitiveType = 0x8000,
    FlipUVs = 0x800000,
}

public enum Return
{
    Success = 0,
    Failure = -1,
    OutOfMemory = -3,
}

public enum TextureType : uint
{
    Diffuse = 1,
    Emissive = 4,
    Normals = 6,
    Lightmap = 10,
    BaseColor = 12,
    NormalCamera = 13,
    EmissionColor = 14,
    Metalness = 15,
    DiffuseRoughness = 16,
    AmbientOcclusion = 17,
}

public enum MetadataType
{
    Bool = 0,
    Int32 = 1,
    Uint64 = 2,
    Float = 3,
    Double = 4,
    AssimpString = 5,
    Vector3D = 6,
    Metadata = 7,
}

/// <summary>aiString: a length and up to 1024 UTF-8 bytes.</summary>
public unsafe struct AssimpString
{
    public uint Length;
    public fixed byte Data[1024];
}

public struct Scene
{
    public uint MFlags;
    public unsafe Node* MRootNode;
    public uint MNumMeshes;
    public unsafe Mesh** MMeshes;
    public uint MNumMaterials;
    public unsafe Material** MMaterials;
    public uint MNumAnimations;
    public unsafe Animation** MAnimations;
    public uint MNumTextures;
    public unsafe Texture** MTextures;
    public uint MNumLights;
    public unsafe void** MLights;
    public uint MNumCameras;
    public unsafe void** MCameras;
    public unsafe Metadata* MMetaData;
    public AssimpString MName;
    public uint MNumSkeletons;
    public unsafe void** MSkeletons;
    public unsafe void* MPrivate;
}

public struct Node
{
    public AssimpString MName;
    /// <summary>Row-major as assimp stores it: translation in M14, M24, M34.</summary>
    public Matrix4x4 MTransformation;
    public unsafe Node* MParent;
    public uint MNumChildren;
    public unsafe Node** MChildren;
    public uint MNumMeshes;
    public unsafe uint* MMeshes;
    public unsafe Metadata* MMetaData;
}

/// <summary>aiMesh's eight per-set pointers (colours, texture coordinates).</summary>
[InlineArray(8)]
public struct PointerSets
{
    private nint _first;
}

public struct Mesh
{
    public uint MPrimitiveTypes;
    public uint MNumVertices;
    public uint MNumFaces;
    public unsafe Vector3* MVertices;
    public unsafe Vector3* MNormals;
    public unsafe Vector3* MTangents;
    public unsafe Vector3* MBitangents;
    public PointerSets MColors;
    public PointerSets MTextureCoords;
    public unsafe fixed uint MNumUVComponents[8];
    public unsafe Face* MFaces;
    public uint MNumBones;
    public unsafe Bone** MBones;
    public uint MMaterialIndex;
    public AssimpString MName;
    public uint MNumAnimMeshes;
    public unsafe void** MAnimMeshes;
    public uint MMethod;
    public AABB MAABB;
    public unsafe AssimpString** MTextureCoordsNames;
}

public struct AABB
{
    public Vector3 MMin;
    public Vector3 MMax;
}

public struct Face
{
    public uint MNumIndices;
    public unsafe uint* MIndices;
}

public struct Bone
{
    public AssimpString MName;
    public uint MNumWeights;
    public unsafe Node* MArmature;
    public unsafe Node* MNode;
    public unsafe VertexWeight* MWeights;
    /// <summary>Mesh space to bone space, row-major as assimp stores it.</summary>
    public Matrix4x4 MOffsetMatrix;
}

public struct VertexWeight
{
    public uint MVertexId;
    public float MWeight;
}

public struct Material
{
    public unsafe void** MProperties;
    public uint MNumProperties;
    public uint MNumAllocated;
}

public struct Texture
{
    /// <summary>Pixel width, or the byte count of a compressed image when <see cref="MHeight"/> is 0.</summary>
    public uint MWidth;
    public uint MHeight;
    public unsafe fixed byte AchFormatHint[9];
    /// <summary>Texels of four bytes each, b, g, r, a.</summary>
    public unsafe byte* PcData;
    public AssimpString MFilename;
}

public struct Animation
{
    public AssimpString MName;
    public double MDuration;
    public double MTicksPerSecond;
    public uint MNumChannels;
    public unsafe NodeAnim** MChannels;
    public uint MNumMeshChannels;
    public unsafe void** MMeshChannels;
    public uint MNumMorphMeshChannels;
    public unsafe void** MMorphMeshChannels;
}

public struct NodeAnim
{
    public AssimpString MNodeName;
    public uint MNumPositionKeys;
    public unsafe VectorKey* MPositionKeys;
    public uint MNumRotationKeys;
    public unsafe QuatKey* MRotationKeys;
    public uint MNumScalingKeys;
    public unsafe VectorKey* MScalingKeys;
    public uint MPreState;
    public uint MPostState;
}

public struct VectorKey
{
    public double MTime;
    public Vector3 MValue;
}

/// <summary>aiQuaternion stores w first.</summary>
public struct AssimpQuaternion
{
    public float W;
    public float X;
    public float Y;
    public float Z;
}

public struct QuatKey
{
    public double MTime;
    public AssimpQuaternion MValue;
}

public struct Metadata
{
    public uint MNumProperties;
    public unsafe AssimpString* MKeys;
    public unsafe MetadataEntry* MValues;
}

public struct MetadataEntry
{
    public MetadataType MType;
    public unsafe void* MData;
}
