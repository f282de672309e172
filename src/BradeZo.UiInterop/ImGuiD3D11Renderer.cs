/*
 * Draws ImGui draw data with Direct3D 11. On each frame, Render first syncs the textures listed in
 * the draw data. It then copies the vertices and indices of every command list, back to back, into
 * two shared dynamic buffers, writes an orthographic projection, sets the whole pipeline state and
 * issues one indexed draw per command. Textures are found by a 64-bit handle equal to the shader
 * resource view's native pointer, either in the owned table filled by CreateImage or in the table
 * of caller views filled by UseTexture. Pipeline objects are made once in the constructor,
 * geometry buffers grow on demand, and Dispose frees what the renderer owns.
 */
using System.Numerics;
using System.Runtime.InteropServices;
using Hexa.NET.ImGui;
using Vortice.Direct3D;
using Vortice.Direct3D11;
using Vortice.DXGI;
using Vortice.Mathematics;

namespace BradeZo.UiInterop;

public sealed unsafe partial class ImGuiD3D11Renderer : IDisposable
{
    private readonly ID3D11Device _device;
    private readonly ID3D11DeviceContext _context;
    private readonly ID3D11VertexShader _vs;
    private readonly ID3D11PixelShader _ps;
    private readonly ID3D11InputLayout _layout;
    private readonly ID3D11Buffer _projection;
    private readonly ID3D11BlendState _blend;
    private readonly ID3D11RasterizerState _raster;
    private readonly ID3D11DepthStencilState _depth;
    private readonly ID3D11SamplerState _sampler;
    /// <summary>
    /// Created on the first Render and replaced by a larger buffer when a frame needs more; the two
    /// capacity fields count elements, not bytes.
    /// </summary>
    private ID3D11Buffer? _vertices;
    private ID3D11Buffer? _indices;
    private int _vertexCapacity;
    private int _indexCapacity;
    /// <summary>
    /// Textures this renderer created and must dispose, keyed by the view's native pointer, which
    /// is the value handed to ImGui as the texture ID.
    /// </summary>
    private readonly Dictionary<ulong, (ID3D11Texture2D Texture, ID3D11ShaderResourceView View)> _textures = [];
    /// <summary>
    /// Views passed in through UseTexture; they are only referenced here, and Dispose clears this
    /// table without disposing them.
    /// </summary>
    private readonly Dictionary<ulong, ID3D11ShaderResourceView> _external = [];
    private bool _disposed;

    /// <summary>
    /// Registering the same view again overwrites its entry; ReleaseImage never removes entries
    /// from this table.
    /// </summary>
    public ImTextureID UseTexture(ID3D11ShaderResourceView view)
    {
        var handle = (ulong)view.NativePointer;
        _external[handle] = view;
        return new ImTextureID(handle);
    }

    public ImTextureID CreateImage(int width, int height, byte[] rgba)
    {
        ObjectDisposedException.ThrowIf(_disposed, this);
        // The 4096 cap keeps width * height * 4 at most 67,108,864, so the length check cannot
        // overflow; a 2 by 3 image needs exactly 24 bytes.
        if (width < 1 || height < 1 || width > 4096 || height > 4096 || rgba is null || rgba.Length != width * height * 4)
        {
            throw new ArgumentException("The picture does not match its size.");
        }
        // Pinning keeps the array in place while Direct3D reads the initial data; the row pitch is
        // width * 4 for four-byte RGBA pixels.
        fixed (byte* pixels = rgba)
        {
            var desc = new Texture2DDescription(Format.R8G8B8A8_UNorm, (uint)width, (uint)height, 1, 1, BindFlags.ShaderResource,
                ResourceUsage.Default, CpuAccessFlags.None);
            var texture = _device.CreateTexture2D(desc, new SubresourceData((nint)pixels, (uint)(width * 4)));
            var view = _device.CreateShaderResourceView(texture);
            var handle = (ulong)view.NativePointer;
            // Add throws if this handle is already in the table.
            _textures.Add(handle, (texture, view));
            return new ImTextureID(handle);
        }
    }

    public void ReleaseImage(ImTextureID id)
    {
        // IDs that are not in the owned table, such as the default ID or an ID from UseTexture,
        // are ignored.
        if (_textures.Remove(id.Handle, out var value))
        {
            value.View.Dispose();
            value.Texture.Dispose();
        }
    }

    /// <summary>
    /// Serves the textures the frame asks for, the font atlas among them: a new or changed one is
    /// made again whole from its pixels, and one no longer drawn is freed.
    /// </summary>
    private void UploadTextures(ImDrawDataPtr data)
    {
        var textures = data.Textures;
        if (textures == null) return;
        for (int n = 0; n < textures->Size; n++)
        {
            var texture = textures->Data[n];
            if (texture.Status is ImTextureStatus.WantCreate or ImTextureStatus.WantUpdates)
            {
                // The old image, if any, is freed before its replacement takes the texture's ID.
                ReleaseImage(texture.TexID);
                // The whole image is copied on every update because CreateImage rebuilds the
                // texture instead of patching changed regions; the size assumes four bytes per
                // pixel, matching the RGBA format.
                var pixels = new byte[texture.Width * texture.Height * 4];
                Marshal.Copy((nint)texture.GetPixels(), pixels, 0, pixels.Length);
                texture.SetTexID(CreateImage(texture.Width, texture.Height, pixels));
                texture.SetStatus(ImTextureStatus.OK);
            }
            else if (texture.Status == ImTextureStatus.WantDestroy && texture.UnusedFrames > 0)
            {
                ReleaseImage(texture.TexID);
                texture.SetTexID(default);
                texture.SetStatus(ImTextureStatus.Destroyed);
            }
        }
    }

    public ImGuiD3D11Renderer(ID3D11Device device, ID3D11DeviceContext context, string shaderDirectory)
    {
        _device = device;
        _context = context;
        // The vertex shader bytecode is kept so the input layout can be validated against it.
        var vsBlob = File.ReadAllBytes(Path.Combine(shaderDirectory, "EditorUiVS.cso"));
        _vs = device.CreateVertexShader(vsBlob);
        _ps = device.CreatePixelShader(File.ReadAllBytes(Path.Combine(shaderDirectory, "EditorUiPS.cso")));
        // Offsets 0, 8 and 16 match ImDrawVert: a two-float position, a two-float UV and a packed
        // 32-bit color.
        _layout = device.CreateInputLayout(
        [
            new InputElementDescription("POSITION", 0, Format.R32G32_Float, 0, 0),
            new InputElementDescription("TEXCOORD", 0, Format.R32G32_Float, 8, 0),
            new InputElementDescription("COLOR", 0, Format.R8G8B8A8_UNorm, 16, 0),
        ], vsBlob);
        _projection = DynamicBuffer(Marshal.SizeOf<Matrix4x4>(), BindFlags.ConstantBuffer);
        var blend = new BlendDescription();
        // Color uses ordinary alpha blending, while alpha uses One and InverseSourceAlpha so
        // destination alpha accumulates coverage.
        blend.RenderTarget[0] = new RenderTargetBlendDescription
        {
            BlendEnable = true,
            SourceBlend = Blend.SourceAlpha,
            DestinationBlend = Blend.InverseSourceAlpha,
            BlendOperation = BlendOperation.Add,
            SourceBlendAlpha = Blend.One,
            DestinationBlendAlpha = Blend.InverseSourceAlpha,
            BlendOperationAlpha = BlendOperation.Add,
            RenderTargetWriteMask = ColorWriteEnable.All,
        };
        _blend = device.CreateBlendState(blend);
        // Scissor testing must be on because Render clips each command with RSSetScissorRect;
        // culling is off, so triangles of either winding are drawn.
        _raster = device.CreateRasterizerState(new RasterizerDescription
        {
            FillMode = FillMode.Solid,
            CullMode = CullMode.None,
            ScissorEnable = true,
            DepthClipEnable = true,
        });
        _depth = device.CreateDepthStencilState(new DepthStencilDescription { DepthEnable = false, StencilEnable = false });
        // Clamp addressing stops samples at a texture's edge from wrapping to the opposite side;
        // the LOD range is unbounded.
        _sampler = device.CreateSamplerState(new SamplerDescription(Filter.MinMagMipLinear, TextureAddressMode.Clamp,
            TextureAddressMode.Clamp, TextureAddressMode.Clamp, 0, 1, ComparisonFunction.Never, float.MinValue, float.MaxValue));
    }

    /// <summary>
    /// CPU-writable buffers, meant to be refilled with Map and WriteDiscard.
    /// </summary>
    private ID3D11Buffer DynamicBuffer(int bytes, BindFlags flags) =>
        _device.CreateBuffer(new BufferDescription((uint)bytes, flags, ResourceUsage.Dynamic,
            CpuAccessFlags.Write, ResourceOptionFlags.None, 0));

    public void Render(ImDrawDataPtr data)
    {
        ObjectDisposedException.ThrowIf(_disposed, this);
        // Textures are synced even on frames that draw nothing, so atlas changes are not lost.
        UploadTextures(data);
        if (data.TotalVtxCount == 0 || data.DisplaySize.X <= 0 || data.DisplaySize.Y <= 0) return;
        if (data.TotalVtxCount > 2_000_000 || data.TotalIdxCount > 6_000_000)
        {
            throw new InvalidOperationException("UI draw data exceeds the prototype budget.");
        }
        // Capacity grows with headroom: 12,000 vertices allocate room for 17,000. Buffers never
        // shrink.
        if (_vertexCapacity < data.TotalVtxCount)
        {
            _vertices?.Dispose();
            _vertexCapacity = data.TotalVtxCount + 5000;
            _vertices = DynamicBuffer(_vertexCapacity * sizeof(ImDrawVert), BindFlags.VertexBuffer);
        }
        if (_indexCapacity < data.TotalIdxCount)
        {
            _indices?.Dispose();
            _indexCapacity = data.TotalIdxCount + 10_000;
            // Indices are 16-bit, matching the R16_UInt format bound below.
            _indices = DynamicBuffer(_indexCapacity * sizeof(ushort), BindFlags.IndexBuffer);
        }
        // WriteDiscard returns fresh memory, so last frame's contents are not kept; the finally
        // blocks unmap both buffers even if a copy throws.
        var mappedVertices = _context.Map(_vertices!, MapMode.WriteDiscard);
        try
        {
            var mappedIndices = _context.Map(_indices!, MapMode.WriteDiscard);
            try
            {
                byte* verticesDestination = (byte*)mappedVertices.DataPointer;
                byte* indicesDestination = (byte*)mappedIndices.DataPointer;
                // Lists are packed in order, and the draw loop relies on that same order to
                // compute each list's base offsets.
                for (int n = 0; n < data.CmdListsCount; n++)
                {
                    var list = data.CmdLists[n];
                    int vertexBytes = list.VtxBuffer.Size * sizeof(ImDrawVert);
                    int indexBytes = list.IdxBuffer.Size * sizeof(ushort);
                    Buffer.MemoryCopy((void*)list.VtxBuffer.Data, verticesDestination, vertexBytes, vertexBytes);
                    Buffer.MemoryCopy((void*)list.IdxBuffer.Data, indicesDestination, indexBytes, indexBytes);
                    verticesDestination += vertexBytes;
                    indicesDestination += indexBytes;
                }
            }
            finally { _context.Unmap(_indices!, 0); }
        }
        finally { _context.Unmap(_vertices!, 0); }
        // Top and bottom are swapped so that Y grows downward as in ImGui; DisplayPos maps to the
        // top-left corner.
        var projection = Matrix4x4.CreateOrthographicOffCenter(data.DisplayPos.X, data.DisplayPos.X + data.DisplaySize.X,
            data.DisplayPos.Y + data.DisplaySize.Y, data.DisplayPos.Y, -1f, 1f);
        var mapped = _context.Map(_projection, MapMode.WriteDiscard);
        try { *(Matrix4x4*)mapped.DataPointer = projection; }
        finally { _context.Unmap(_projection, 0); }
        // All state is set on every Render, so earlier bindings on the context do not affect the
        // UI; none of it is restored afterwards.
        _context.IASetInputLayout(_layout);
        _context.IASetPrimitiveTopology(PrimitiveTopology.TriangleList);
        _context.IASetVertexBuffer(0, _vertices!, (uint)sizeof(ImDrawVert), 0);
        _context.IASetIndexBuffer(_indices!, Format.R16_UInt, 0);
        _context.VSSetShader(_vs);
        _context.VSSetConstantBuffer(0, _projection);
        _context.PSSetShader(_ps);
        _context.PSSetSampler(0, _sampler);
        _context.OMSetBlendState(_blend);
        _context.OMSetDepthStencilState(_depth, 0);
        _context.RSSetState(_raster);
        // Viewport is in framebuffer pixels: a 1280 by 720 display at scale 2 gives 2560 by 1440.
        _context.RSSetViewport(new Viewport(0, 0, data.DisplaySize.X * data.FramebufferScale.X,
            data.DisplaySize.Y * data.FramebufferScale.Y));
        int vtxOffset = 0;
        int idxOffset = 0;
        for (int n = 0; n < data.CmdListsCount; n++)
        {
            var list = data.CmdLists[n];
            for (int c = 0; c < list.CmdBuffer.Size; c++)
            {
                var command = list.CmdBuffer[c];
                if ((nuint)(nint)command.UserCallback != 0)
                {
                    throw new NotSupportedException("Custom native UI draw callbacks are not supported by this prototype.");
                }
                // Moves the clip rectangle into framebuffer pixels: ClipRect (110, 60, 310, 160)
                // with DisplayPos (100, 50) and scale 2 becomes (20, 20, 420, 220).
                var clip = (command.ClipRect - new Vector4(data.DisplayPos.X, data.DisplayPos.Y,
                    data.DisplayPos.X, data.DisplayPos.Y)) * new Vector4(data.FramebufferScale.X, data.FramebufferScale.Y,
                    data.FramebufferScale.X, data.FramebufferScale.Y);
                // After clamping to the framebuffer, commands with an empty clip area are skipped.
                int left = (int)MathF.Max(0, clip.X);
                int top = (int)MathF.Max(0, clip.Y);
                int right = (int)MathF.Min(data.DisplaySize.X * data.FramebufferScale.X, clip.Z);
                int bottom = (int)MathF.Min(data.DisplaySize.Y * data.FramebufferScale.Y, clip.W);
                if (right <= left || bottom <= top) continue;
                _context.RSSetScissorRect(left, top, right - left, bottom - top);
                // The handle is looked up first among owned textures, then among views from
                // UseTexture; a handle in neither table throws.
                var handle = ImGui.GetTexID(ref command.TexRef).Handle;
                ID3D11ShaderResourceView view;
                if (_textures.TryGetValue(handle, out var texture)) { view = texture.View; }
                else if (!_external.TryGetValue(handle, out view!)) { throw new InvalidOperationException("Unknown UI texture."); }
                _context.PSSetShaderResource(0, view);
                // Command offsets are relative to their own list, so the running totals of earlier
                // lists are added to address the packed buffers.
                _context.DrawIndexed(command.ElemCount, command.IdxOffset + (uint)idxOffset,
                    (int)command.VtxOffset + vtxOffset);
            }
            vtxOffset += list.VtxBuffer.Size;
            idxOffset += list.IdxBuffer.Size;
        }
    }

    public void Dispose()
    {
        // Repeated calls return at once; once the flag is set, CreateImage and Render throw.
        if (_disposed) return;
        _disposed = true;
        foreach (var item in _textures.Values) { item.View.Dispose(); item.Texture.Dispose(); }
        _textures.Clear();
        _external.Clear();
        _vertices?.Dispose();
        _indices?.Dispose();
        _projection.Dispose(); _layout.Dispose(); _vs.Dispose(); _ps.Dispose(); _blend.Dispose();
        _raster.Dispose(); _depth.Dispose(); _sampler.Dispose();
    }
}
