using System.Numerics;
using Silk.NET.Assimp;

namespace BradeZo.MeshImport;

/// <summary>
/// One imported clip, sampled at a fixed rate so it can be handed to the same
/// playback path as any other animation.
/// </summary>
public sealed class ImportedClip
{
    public string Name { get; init; } = "";

    public float Duration { get; init; }

    public float FramesPerSecond { get; init; }

    /// <summary>Pose frames; each holds one world-space matrix per joint, in skeleton order.</summary>
    public Matrix4x4[][] JointWorld { get; init; } = Array.Empty<Matrix4x4[]>();
}

public static partial class SkeletalMeshReader
{
    private sealed class NodeInfo
    {
        public unsafe Node* Node;

        public int Parent;

        public string Name = "";

        public Matrix4x4 Local;

        /// <summary>Transform from this node's own space to model space.</summary>
        public Matrix4x4 Global;
    }

    private static unsafe List<NodeInfo> Nodes(Scene* scene)
    {
        List<NodeInfo> nodes = new();

        Stack<(nint Node, int Parent)> stack = new();
        stack.Push(((nint)scene->MRootNode, -1));

        while (stack.Count > 0)
        {
            (nint value, int parent) = stack.Pop();
            Node* node = (Node*)value;

            NodeInfo info = new()
            {
                Node = node,
                Parent = parent,
                Name = Text(node->MName),
                Local = Rows(node->MTransformation),
            };
            info.Global = parent < 0 ? info.Local : info.Local * nodes[parent].Global;

            int own = nodes.Count;
            nodes.Add(info);

            for (int child = (int)node->MNumChildren - 1; child >= 0; child--)
            {
                stack.Push(((nint)node->MChildren[child], own));
            }
        }

        return nodes;
    }

    /// <summary>
    /// Maps node index to the animation channel that moves it. Channel order
    /// in the file is not guaranteed to follow the hierarchy.
    /// </summary>
    private static unsafe Dictionary<int, nint> Channels(Animation* animation, List<NodeInfo> nodes)
    {
        Dictionary<int, nint> channels = new();

        for (uint i = 0; i < animation->MNumChannels; i++)
        {
            NodeAnim* channel = animation->MChannels[i];
            string name = Text(channel->MNodeName);

            for (int node = 0; node < nodes.Count; node++)
            {
                if (nodes[node].Name == name)
                {
                    channels[node] = (nint)channel;
                    break;
                }
            }
        }

        return channels;
    }

    /// <summary>
    /// Poses every node at the given time, sampling channels where one exists
    /// and falling back to the node's own transform otherwise, so a node with
    /// no channel always shows its rest pose rather than identity.
    /// </summary>
    private static unsafe Matrix4x4[] Pose(List<NodeInfo> nodes, Dictionary<int, nint> channels, double time)
    {
        Matrix4x4[] global = new Matrix4x4[nodes.Count];

        for (int node = 0; node < nodes.Count; node++)
        {
            Matrix4x4 local = channels.TryGetValue(node, out nint value)
                ? Sample((NodeAnim*)value, time, nodes[node].Local)
                : nodes[node].Local;

            global[node] = nodes[node].Parent < 0 ? local : local * global[nodes[node].Parent];
        }

        return global;
    }

    /// <summary>
    /// A channel's local transform at a time in ticks, row-vector form. The keys either side of
    /// the time are blended, positions and scales linearly and rotations spherically; a time
    /// outside the keys holds the nearest one, and a part the channel has no keys for keeps the
    /// fallback's.
    /// </summary>
    private static unsafe Matrix4x4 Sample(NodeAnim* channel, double time, Matrix4x4 fallback)
    {
        Matrix4x4.Decompose(fallback, out Vector3 scale, out Quaternion turn, out Vector3 place);

        VectorKey* positions = channel->MPositionKeys;
        if (channel->MNumPositionKeys > 0)
        {
            (uint from, uint to, float amount) = Between(channel->MNumPositionKeys, key => positions[key].MTime, time);
            place = Vector3.Lerp(positions[from].MValue, positions[to].MValue, amount);
        }

        QuatKey* rotations = channel->MRotationKeys;
        if (channel->MNumRotationKeys > 0)
        {
            (uint from, uint to, float amount) = Between(channel->MNumRotationKeys, key => rotations[key].MTime, time);
            AssimpQuaternion a = rotations[from].MValue;
            AssimpQuaternion b = rotations[to].MValue;
            turn = Quaternion.Slerp(new Quaternion(a.X, a.Y, a.Z, a.W), new Quaternion(b.X, b.Y, b.Z, b.W), amount);
        }

        VectorKey* scalings = channel->MScalingKeys;
        if (channel->MNumScalingKeys > 0)
        {
            (uint from, uint to, float amount) = Between(channel->MNumScalingKeys, key => scalings[key].MTime, time);
            scale = Vector3.Lerp(scalings[from].MValue, scalings[to].MValue, amount);
        }

        return Matrix4x4.CreateScale(scale) * Matrix4x4.CreateFromQuaternion(turn) * Matrix4x4.CreateTranslation(place);
    }

    /// <summary>
    /// The keys either side of a time and how far between them it lies; before the first key or
    /// after the last, both are that key.
    /// </summary>
    private static (uint From, uint To, float Amount) Between(uint count, Func<uint, double> timeOf, double time)
    {
        uint to = 0;
        while (to < count && timeOf(to) <= time)
        {
            to++;
        }

        if (to == 0 || to == count)
        {
            uint only = to == 0 ? 0 : count - 1;
            return (only, only, 0f);
        }

        double start = timeOf(to - 1);
        return (to - 1, to, (float)((time - start) / (timeOf(to) - start)));
    }

    /// <summary>
    /// Samples the scene's first clip at a fixed rate, keeping the world-space
    /// matrix of each joint in skeleton order. Yields nothing when the scene
    /// has no clip, no joints, or no channel that moves one of its nodes.
    /// </summary>
    private static unsafe ImportedClip? ReadClip(
        Scene* scene,
        List<NodeInfo> nodes,
        Dictionary<int, int> jointOf,
        float fps)
    {
        if (scene->MNumAnimations == 0 || jointOf.Count == 0)
        {
            return null;
        }

        Animation* animation = scene->MAnimations[0];
        double ticks = animation->MTicksPerSecond > 0 ? animation->MTicksPerSecond : 25;
        float duration = (float)(animation->MDuration / ticks);
        if (!float.IsFinite(duration) || duration <= 0f)
        {
            return null;
        }

        fps = Math.Clamp(fps, 1f, 240f);
        Dictionary<int, nint> channels = Channels(animation, nodes);
        if (channels.Count == 0)
        {
            return null;
        }

        int frameCount = Math.Max(2, (int)MathF.Ceiling(duration * fps) + 1);
        int[] jointNodes = jointOf.OrderBy(pair => pair.Value).Select(pair => pair.Key).ToArray();
        Matrix4x4[][] frames = new Matrix4x4[frameCount][];

        for (int frame = 0; frame < frameCount; frame++)
        {
            double time = Math.Min((double)frame / fps, duration) * ticks;
            Matrix4x4[] global = Pose(nodes, channels, time);
            frames[frame] = jointNodes.Select(node => global[node]).ToArray();
        }

        return new ImportedClip
        {
            Name = Text(animation->MName),
            Duration = duration,
            FramesPerSecond = fps,
            JointWorld = frames,
        };
    }
}
