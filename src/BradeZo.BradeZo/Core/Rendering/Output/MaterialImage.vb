Imports System.IO
Imports System.Numerics
Imports BradeZo.BradeZo.Core.Rendering.D3D

Namespace Core.Rendering.Output

    ''' <summary>A decoded user-loaded texture for scene materials. The bitmap is only colour data; the
    ''' caller decides what it controls, and it can be read as colour or as a 0..1 mask. Each distinct file
    ''' is decoded once into 128x128 texels, 4x4 box-filtered from the D3D11 decode, and sampled bilinearly
    ''' with wrapping, either planar/triplanar or wrapped around the point.</summary>
    Public NotInheritable Class MaterialImage
        Public Const Size As Integer = 128

        Private ReadOnly _pixels As Vector4()

        Private Sub New(pixels As Vector4())
            _pixels = pixels
        End Sub

        Private Shared ReadOnly Cache As New Dictionary(Of String, (LastWrite As DateTime, Image As MaterialImage))(StringComparer.OrdinalIgnoreCase)
        Private Shared ReadOnly CacheLock As New Object

        ''' <summary>The decoded image for a texture file, cached by path and last-write time; Nothing for a
        ''' missing or undecodable file.</summary>
        Public Shared Function Load(path As String) As MaterialImage
            If String.IsNullOrEmpty(path) Then Return Nothing
            Try
                If Not File.Exists(path) Then Return Nothing
                Dim lastWrite = File.GetLastWriteTimeUtc(path)
                SyncLock CacheLock
                    Dim entry As (LastWrite As DateTime, Image As MaterialImage) = Nothing
                    ' A hit counts only while the file's last-write time is unchanged, so an
                    ' edited file is decoded again.
                    If Cache.TryGetValue(path, entry) AndAlso entry.LastWrite = lastWrite Then Return entry.Image
                End SyncLock
                ' Decoding runs outside the lock, so two callers may decode one file at once; the
                ' later store replaces the earlier.
                Dim rgba = D3D11Renderer.LoadTexture(path)
                Dim srcSize = D3D11Renderer.TextureSize
                Dim block = srcSize \ Size
                Dim pixels(Size * Size - 1) As Vector4
                For v = 0 To Size - 1
                    For u = 0 To Size - 1
                        Dim sum = Vector4.Zero
                        For dv = 0 To block - 1
                            For du = 0 To block - 1
                                ' Indexing assumes a 512x512 RGBA byte decode, four bytes per
                                ' texel, so each output texel averages one 4x4 block.
                                Dim i = ((v * block + dv) * srcSize + u * block + du) * 4
                                sum += New Vector4(rgba(i), rgba(i + 1), rgba(i + 2), rgba(i + 3))
                            Next
                        Next
                        ' Dividing by 255 times 16 maps the block sum to 0..1; sixteen texels of
                        ' 255 sum to 4080, giving 1.
                        pixels(v * Size + u) = sum / (255.0F * block * block)
                    Next
                Next
                Dim image As New MaterialImage(pixels)
                SyncLock CacheLock
                    Cache(path) = (lastWrite, image)
                End SyncLock
                Return image
            Catch ex As Exception When TypeOf ex Is IOException _
                OrElse TypeOf ex Is UnauthorizedAccessException _
                OrElse TypeOf ex Is NotSupportedException _
                OrElse TypeOf ex Is ArgumentException _
                OrElse TypeOf ex Is InvalidOperationException _
                OrElse TypeOf ex Is Runtime.InteropServices.COMException _
                OrElse TypeOf ex Is FileFormatException
                Return Nothing
            End Try
        End Function

        ''' <summary>Bilinear sample at normalized UV, wrapping at the edges; RGBA in 0..1.</summary>
        Public Function Sample(u As Single, v As Single) As Vector4
            ' The half-texel shift puts texel centres on exact indices: u = 1.5/128 gives x = 1
            ' and fx = 0.
            Dim x = u * Size - 0.5F
            Dim y = v * Size - 0.5F
            ' A NaN or infinite coordinate returns mid-grey instead of indexing with it.
            If Not Single.IsFinite(x) OrElse Not Single.IsFinite(y) Then Return New Vector4(0.5F)
            Dim x0 = MathF.Floor(x), y0 = MathF.Floor(y)
            Dim fx = x - x0, fy = y - y0
            Dim wrap = Function(value As Single) As Integer
                           ' Mod keeps the sign of the dividend, so a negative index needs Size
                           ' added: -1 gives -1, then 127.
                           Dim i = CInt(CLng(value) Mod Size)
                           Return If(i < 0, i + Size, i)
                       End Function
            Dim x0i = wrap(x0), x1i = wrap(x0 + 1.0F), y0i = wrap(y0), y1i = wrap(y0 + 1.0F)
            Dim a = Vector4.Lerp(_pixels(y0i * Size + x0i), _pixels(y0i * Size + x1i), fx)
            Dim b = Vector4.Lerp(_pixels(y1i * Size + x0i), _pixels(y1i * Size + x1i), fx)
            Return Vector4.Lerp(a, b, fy)
        End Function

        ''' <summary>The per-axis blend weights for a projection mode: 0 blends the three axes by the fourth
        ''' power of the normal, 1 picks the dominant axis, any other mode projects along Y.</summary>
        Public Shared Function Weights(normal As Vector3, mode As Integer) As Vector3
            Dim n = Vector3.Abs(normal)
            If mode = 0 Then
                Dim nn = n * n * n * n
                ' The floor stops a zero normal dividing by zero, leaving all weights zero; normal
                ' (1,1,0)/√2 gives 0.5, 0.5, 0.
                Return nn / MathF.Max(nn.X + nn.Y + nn.Z, 1.0E-20F)
            ElseIf mode = 1 Then
                ' X wins only when it strictly exceeds both, an X-Y tie goes to Y, and a Y-Z tie
                ' goes to Z.
                Return If(n.X > n.Y AndAlso n.X > n.Z, Vector3.UnitX, If(n.Y > n.Z, Vector3.UnitY, Vector3.UnitZ))
            Else
                Return Vector3.UnitY
            End If
        End Function

        ''' <summary>The wrapped UV for a decalling mode (3 = spherical, else cylindrical), scaled by the rounded
        ''' tiles.</summary>
        Public Shared Function Wrapped(p As Vector3, mode As Integer, tiling As Single) As Vector2
            ' Rounding to whole tiles makes the jump in u at the atan2 seam a whole number, which
            ' sampling wraps away.
            Dim tiles = MathF.Max(MathF.Round(tiling), 1.0F)
            ' 1/(2π) maps the angle's -π..π to one tile per turn.
            Dim u = MathF.Atan2(p.Z, p.X) * 0.15915494F * tiles
            Dim v = If(mode = 3,
                MathF.Acos(Math.Clamp(p.Y / MathF.Max(p.Length(), 1.0E-06F), -1.0F, 1.0F)) * 0.3183099F * MathF.Max(tiles * 0.5F, 1.0F),
                -p.Y * tiling)
            Return New Vector2(u, v)
        End Function

        ''' <summary>Sample at a given UV after the placement transform.</summary>
        Public Function SampleUv(uv As Vector2, place As Matrix3x2) As Vector4
            Return SamplePlaced(uv.X, uv.Y, place)
        End Function

        ''' <summary>Sample at a point under a projection mode (above 2 the point is wrapped through Wrapped),
        ''' blending the three axis pictures weighted by the blend weights.</summary>
        Public Function SampleMapped(p As Vector3, normal As Vector3, mode As Integer, tiling As Single, Optional place As Matrix3x2? = Nothing) As Vector4
            Dim placeMatrix = If(place, Matrix3x2.Identity)
            If mode > 2 Then
                Dim wp = Wrapped(p, mode, tiling)
                Return SamplePlaced(wp.X, wp.Y, placeMatrix)
            End If
            Dim w = Weights(normal, mode)
            Dim result = Vector4.Zero
            ' Zero-weight axes are skipped, so mode 1 and other modes take one sample.
            If w.X > 0.0F Then result += w.X * SamplePlaced(p.Z * tiling, p.Y * tiling, placeMatrix)
            If w.Y > 0.0F Then result += w.Y * SamplePlaced(p.X * tiling, p.Z * tiling, placeMatrix)
            If w.Z > 0.0F Then result += w.Z * SamplePlaced(p.X * tiling, p.Y * tiling, placeMatrix)
            Return result
        End Function

        ''' <summary>The world-space normal a normal map gives: each axis picture's texel is decoded as a
        ''' tangent-space offset, its slopes scaled by strength, combined with the surface normal and blended
        ''' by the projection weights; a flat texel leaves the normal unchanged. Modes above 2 wrap the point
        ''' and tilt along the wrap tangent.</summary>
        Public Function Bend(p As Vector3, normal As Vector3, mode As Integer, tiling As Single, strength As Single, Optional place As Matrix3x2? = Nothing) As Vector3
            Dim placeMatrix = If(place, Matrix3x2.Identity)
            Dim decode = Function(texel As Vector4) As Vector3
                             Dim q = New Vector2(texel.X * 2.0F - 1.0F, texel.Y * 2.0F - 1.0F)
                             Dim m = New Vector2(q.X * placeMatrix.M11 + q.Y * placeMatrix.M12,
                                                 q.X * placeMatrix.M21 + q.Y * placeMatrix.M22)
                             ' The placement's linear part turns the slope, then its length is
                             ' restored, so placement scale or shear steers the bend but never
                             ' strengthens it; a collapsed result keeps the unturned slope.
                             If m.Length() > 1.0E-08F Then q = m * (q.Length() / m.Length())
                             Return New Vector3(q.X, q.Y, texel.Z * 2.0F - 1.0F)
                         End Function
            If mode > 2 Then
                Dim wp = Wrapped(p, mode, tiling)
                Dim q2 = decode(SamplePlaced(wp.X, wp.Y, placeMatrix))
                q2.X *= strength : q2.Y *= strength
                ' The tangent circles the Y axis; the small offset keeps it from being a zero
                ' vector when the point lies on that axis.
                Dim t = Vector3.Normalize(New Vector3(-p.Z, 0.0F, p.X) + New Vector3(1.0E-05F))
                Return Vector3.Normalize(t * q2.X + Vector3.Normalize(Vector3.Cross(normal, t)) * q2.Y + normal * q2.Z)
            End If
            Dim w = Weights(normal, mode)
            Dim flat = New Vector3(0.0F, 0.0F, 1.0F)
            Dim dx = If(w.X > 0.0F, decode(SamplePlaced(p.Z * tiling, p.Y * tiling, placeMatrix)), flat)
            Dim dy = If(w.Y > 0.0F, decode(SamplePlaced(p.X * tiling, p.Z * tiling, placeMatrix)), flat)
            Dim dz = If(w.Z > 0.0F, decode(SamplePlaced(p.X * tiling, p.Y * tiling, placeMatrix)), flat)
            ' Each axis picture's offset is built in its own plane axes and swizzled back below; a
            ' flat texel turns back into the normal, and the absolute Z keeps a negative texel Z
            ' from flipping the normal.
            dx = New Vector3(dx.X * strength + normal.Z, dx.Y * strength + normal.Y, MathF.Abs(dx.Z) * normal.X)
            dy = New Vector3(dy.X * strength + normal.X, dy.Y * strength + normal.Z, MathF.Abs(dy.Z) * normal.Y)
            dz = New Vector3(dz.X * strength + normal.X, dz.Y * strength + normal.Y, MathF.Abs(dz.Z) * normal.Z)
            Dim blended = New Vector3(dx.Z, dx.Y, dx.X) * w.X + New Vector3(dy.X, dy.Z, dy.Y) * w.Y + dz * w.Z
            ' All-zero weights or offsets leave the normal unchanged.
            Return If(blended.LengthSquared() > 0.0F, Vector3.Normalize(blended), normal)
        End Function

        ''' <summary>Sample after transforming the UV by the placement matrix.</summary>
        Private Function SamplePlaced(u As Single, v As Single, place As Matrix3x2) As Vector4
            Dim placed = Vector2.Transform(New Vector2(u, v), place)
            Return Sample(placed.X, placed.Y)
        End Function

    End Class

End Namespace
