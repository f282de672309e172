' Bakes a compiled scene into decal images and a JSON manifest saved beside them. Bake renders six
' image planes with a headless Direct3D 11 renderer and rejects the result if the first plane
' shows no coverage. It then passes the planes to SaveImages, which can also be called on its own
' with planes made elsewhere. OutputPaths sets the file names and their order from the Outputs
' table, and SaveImages relies on that order matching the filtered table. Images and manifest are
' written to a staging folder first, then moved over the final names, with a rollback if a move
' fails.
Imports System.IO
Imports System.Numerics
Imports System.Threading
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports BradeZo.BradeZo.Core.Rendering.D3D
Imports BradeZo.BradeZo.Core.SDF.Evaluation
Imports BradeZo.BradeZo.Utils.Math
Imports BradeZo.UiInterop

Namespace Core.Rendering.Output

    Public NotInheritable Class DecalBaker

        ''' <summary>
        ''' Each entry links one map flag to its file suffix, to the renderer plane it reads (0 to
        ''' 5) and to a channel. Channel -1 saves the plane's colour as is; 0, 1 or 2 saves that one
        ''' channel of plane 2 as greyscale, so ao, roughness and metallic share the ORM plane.
        ''' Plane 3, the height plane, is the only one at 8 bytes per pixel. Table order is output
        ''' file order.
        ''' </summary>
        Private Shared ReadOnly Outputs As (Maps As BakeMaps, Suffix As String, Plane As Integer, Channel As Integer)() =
            {(BakeMaps.BaseColor, "basecolor", 0, -1), (BakeMaps.Normal, "normal", 1, -1),
             (BakeMaps.Orm, "orm", 2, -1), (BakeMaps.Height, "height", 3, -1),
             (BakeMaps.Emission, "emission", 4, -1), (BakeMaps.Sprite, "sprite", 5, -1),
             (BakeMaps.Occlusion, "ao", 2, 0), (BakeMaps.Roughness, "roughness", 2, 1),
             (BakeMaps.Metallic, "metallic", 2, 2)}

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Names are built from the manifest stem in table order, with the manifest always last;
        ''' for example rock.json with Normal and Height selected gives rock_normal.png,
        ''' rock_height.png, rock.json. Callers take the manifest with Last() and pair the other
        ''' entries by index with the filtered table.
        ''' </summary>
        Public Shared Function OutputPaths(settings As BakeSettings, manifestPath As String) As String()
            settings = settings.Checked(True)
            Dim manifest = System.IO.Path.GetFullPath(manifestPath)
            If Not String.Equals(System.IO.Path.GetExtension(manifest), ".json", StringComparison.OrdinalIgnoreCase) Then _
                 Throw New ArgumentException("Choose a .json bake manifest; its PNG images are saved beside it.")
            Dim stem = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(manifest),
                                              System.IO.Path.GetFileNameWithoutExtension(manifest))
            Return Outputs _
                .Where(Function(item) settings.Maps.HasFlag(item.Maps)) _
                .Select(Function(item) stem & "_" & item.Suffix & ".png") _
                .Append(manifest) _
                .ToArray()
        End Function

        Public Shared Function Bake(scene As CompiledScene, settings As BakeSettings, manifestPath As String,
                                    cancellation As CancellationToken, Optional progress As Action(Of Single) = Nothing) As BakeResult
            settings = settings.Checked(True)
            ' Validation runs before any GPU work, so a bad name or folder fails before rendering
            ' starts.
            ValidateOutput(settings, manifestPath)
            If scene Is Nothing OrElse scene.PrimitiveNodeIds.Count = 0 Then Throw New InvalidOperationException("There is no visible surface to bake.")
            Dim bounds = scene.LooseBounds
            ' The same frame goes to the renderer and into the manifest, so the camera that is
            ' written out matches the one used to render.
            Dim frame = BakeFrame.Create(New EditorBounds(bounds.Min, bounds.Max, ""), settings)
            cancellation.ThrowIfCancellationRequested()

            ' This renderer is headless and owned by the bake.
            Dim planes As Byte()()
            Using renderer = New D3D11Renderer()
                ' A zero window handle and a 1 by 1 size are passed because nothing is shown in a
                ' window; the planes must still match settings.Width by settings.Height when
                ' SaveImages checks them.
                renderer.Initialize(IntPtr.Zero, 1, 1, Vortice.Direct3D.DriverType.Hardware)
                cancellation.ThrowIfCancellationRequested()
                renderer.UpdateScene(scene, Nothing, Nothing)
                If Not String.IsNullOrEmpty(renderer.TextureDiagnostic) Then _
                    Throw New InvalidOperationException("Cannot bake missing textures: " & renderer.TextureDiagnostic)
                planes = renderer.BakeImages(settings, frame, cancellation, progress)
            End Using
            ' The first baked image must show some surface coverage.
            Dim reference = Array.FindIndex(planes, Function(plane) plane IsNot Nothing)
            ' Step is the bytes per pixel: 8 for the height plane, 4 otherwise. Starting at step
            ' minus 1 reaches the alpha byte: index 3 of a 4-byte pixel, or index 7, the high byte
            ' of the 16-bit alpha. For 8-byte pixels the low byte at i - 1 is checked too, so any
            ' non-zero alpha counts as coverage.
            Dim step_ = If(reference = 3, 8, 4)
            Dim has = False
            For i = step_ - 1 To planes(reference).Length - 1 Step step_
                If planes(reference)(i) > 0 OrElse (step_ = 8 AndAlso planes(reference)(i - 1) > 0) Then has = True : Exit For
            Next
            If Not has Then _
                Throw New InvalidOperationException("No surface is visible from this axis at this resolution. Choose another axis or a larger image.")
            Return SaveImages(planes, settings, frame, manifestPath, cancellation, progress)
        End Function

        Public Shared Sub ValidateOutput(settings As BakeSettings, manifestPath As String)
            Dim paths = OutputPaths(settings, manifestPath)
            If Not Directory.Exists(System.IO.Path.GetDirectoryName(paths.Last())) Then _
                Throw New DirectoryNotFoundException("Choose an existing output folder.")
            ' A folder under any output name would make the later File.Move fail, so it is
            ' rejected here.
            If paths.Any(Function(candidate) Directory.Exists(candidate)) Then _
                Throw New IOException("A folder already uses a bake output name. Choose another bake name.")
            If Not settings.Overwrite AndAlso paths.Any(Function(candidate) File.Exists(candidate)) Then _
                Throw New IOException("This bake name already has files. Choose a new name or enable 'Replace existing images'.")
        End Sub

        Public Shared Function SaveImages(planes As Byte()(), settings As BakeSettings, frame As BakeFrame,
                                          manifestPath As String, cancellation As CancellationToken,
                                          Optional progress As Action(Of Single) = Nothing) As BakeResult
            settings = settings.Checked(True)
            ' Validation runs again here because this method is public and can be called without
            ' Bake.
            ValidateOutput(settings, manifestPath)
            Dim paths = OutputPaths(settings, manifestPath)
            Dim manifestFile = paths.Last()
            ' Placing the staging folder beside the manifest keeps every final move inside one
            ' parent folder.
            Dim stagingFolder = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(manifestFile),
                                                       ".phantom-bake-" & Guid.NewGuid().ToString("N"))
            Dim selected = Outputs.Where(Function(item) settings.Maps.HasFlag(item.Maps)).ToArray()
            Dim committed As New List(Of String)()
            Dim replaced As New List(Of String)()
            Dim rollbackComplete = True

            ' Write every file into a staging folder first, then move them into place.
            Directory.CreateDirectory(stagingFolder)
            Try
                cancellation.ThrowIfCancellationRequested()
                ' Six slots are required because the table's plane indices run from 0 to 5.
                If planes Is Nothing OrElse planes.Length <> 6 Then Throw New ArgumentException("The bake needs six image slots.")
                For Each output As (Maps As BakeMaps, Suffix As String, Plane As Integer, Channel As Integer) In selected
                    Dim pixels = planes(output.Plane)
                    ' Expected length is width times bytes per pixel times height; for example 512
                    ' by 512 gives 1,048,576 bytes for a 4-byte plane and 2,097,152 for the height
                    ' plane.
                    Dim step_ = settings.Width * (If(output.Plane = 3, 8, 4))
                    If pixels Is Nothing OrElse pixels.Length <> step_ * settings.Height Then _
                        Throw New ArgumentException("A requested bake image is missing or has the wrong size.")
                Next

                If settings.EdgePadding > 0 Then
                    ' Coverage for padding comes only from the first selected plane's alpha. The
                    ' same owner map is applied to every selected plane, so all padded images
                    ' agree on which pixel each padded pixel copies.
                    Dim sourcePlane = selected(0).Plane
                    Dim owners = EdgeOwners(planes(sourcePlane), settings.Width, settings.Height,
                                            If(sourcePlane = 3, 8, 4), settings.EdgePadding, cancellation)
                    ' Distinct pads a shared plane such as ORM once, even when several of its
                    ' channels are saved.
                    For Each plane In selected.Select(Function(item) item.Plane).Distinct()
                        ExtendColour(planes(plane), If(plane = 3, 8, 4), owners, cancellation)
                    Next
                End If

                Dim textures = New Dictionary(Of String, String)()
                For i = 0 To selected.Length - 1
                    cancellation.ThrowIfCancellationRequested()
                    Dim output = selected(i)
                    ' paths(i) matches selected(i) because both come from the same filter over
                    ' Outputs, in the same order.
                    Dim fileName = System.IO.Path.GetFileName(paths(i))
                    SavePng(System.IO.Path.Combine(stagingFolder, fileName), planes(output.Plane),
                            settings.Width, settings.Height, output.Plane = 3, output.Channel)
                    textures.Add(output.Suffix, fileName)
                    ' Saving reports progress from 0.85 up to 0.99, and 1.0 follows only after the
                    ' commit; for example the second of four images reports 0.85 + 0.14 * 2 / 4 =
                    ' 0.92.
                    progress?.Invoke(0.85F + 0.14F * (i + 1) / selected.Length)
                Next
                ' The manifest names the baked angle, its available images and what each
                ' of their channels means.
                Dim manifest = New With {.formatVersion = 1, .projection = "orthographic", .axis = settings.Axis.ToString(),
                                          .scope = If(settings.EntireScene, "scene", "selection"),
                                          .width = settings.Width, .height = settings.Height,
                                          .marginPercent = settings.Margin, .samples = settings.SamplesPerAxis * settings.SamplesPerAxis,
                                          .bounds = New With {.minimum = frame.Minimum, .maximum = frame.Maximum},
                                          .worldSize = frame.WorldSize,
                                          .camera = New With {.position = frame.Position, .forward = frame.Forward,
                                                              .right = frame.Right, .up = frame.Up, .front = frame.Near, .back = frame.Far},
                                          .alpha = "Straight surface coverage; transparent background. RGB extends into transparent edge padding.",
                                          .normal = If(settings.DirectXNormals, "Camera tangent space, DirectX (-Y)", "Camera tangent space, OpenGL (+Y)"),
                                          .heightEncoding = "16-bit linear RGBA PNG: 0 at camera.back, 1 at camera.front; alpha is surface coverage.",
                                          .orm = "Linear: red = occlusion, green = roughness, blue = metallic.",
                                          .colourSpace = "Base colour, emission and studio-lit sprite are sRGB; all other maps are linear.",
                                          .images = textures}
                ' The manifest is the last entry of paths, so it is also the last file moved into
                ' place.
                File.WriteAllText(System.IO.Path.Combine(stagingFolder, System.IO.Path.GetFileName(manifestFile)),
                                  System.Text.Json.JsonSerializer.Serialize(manifest, New System.Text.Json.JsonSerializerOptions() With {.WriteIndented = True, .IncludeFields = True}))

                ' This is the last cancellation point, because stopping partway through the moves
                ' would leave a mixed set of files.
                cancellation.ThrowIfCancellationRequested()
                Try
                    For Each finalFile In paths
                        ' Existing files are checked again because one may have appeared since
                        ' ValidateOutput ran.
                        If File.Exists(finalFile) Then
                            If Not settings.Overwrite Then _
                                Throw New IOException("A bake output was created by another process. Choose another bake name.")
                            ' Keep the old file until every new file is in place.
                            File.Move(finalFile, System.IO.Path.Combine(stagingFolder, System.IO.Path.GetFileName(finalFile) & ".previous"))
                            ' Recording the replaced file lets the rollback move its .previous
                            ' copy back.
                            replaced.Add(finalFile)
                        End If
                        File.Move(System.IO.Path.Combine(stagingFolder, System.IO.Path.GetFileName(finalFile)), finalFile)
                        ' The committed list records which new files the rollback must delete.
                        committed.Add(finalFile)
                    Next
                Catch original As Exception
                    Try
                        ' New files are deleted before old copies are restored, so no restored
                        ' .previous file collides with a new file of the same name.
                        For Each committedFile In committed : File.Delete(committedFile) : Next
                        For Each replacedFile In replaced
                            File.Move(System.IO.Path.Combine(stagingFolder, System.IO.Path.GetFileName(replacedFile) & ".previous"), replacedFile)
                        Next
                    Catch inner As Exception
                        ' Clearing the flag stops the Finally block from deleting the staging
                        ' folder, which still holds the .previous copies the message points to.
                        rollbackComplete = False
                        Throw New IOException("The bake could not be saved or fully restored. Previous files are preserved in " & stagingFolder,
                                              New AggregateException(original, inner))
                    End Try
                    ' After a complete rollback the original exception is rethrown, and the
                    ' staging folder is then removed.
                    Throw
                End Try
                progress?.Invoke(1.0F)
                ' The image list leaves out the manifest, which is the last path.
                Return New BakeResult(manifestFile, paths.Take(paths.Length - 1).ToArray(), frame.WorldSize)
            Finally
                If rollbackComplete Then
                    ' On success this also deletes the .previous copies of replaced files.
                    For Each stagedFile In Directory.GetFiles(stagingFolder) : File.Delete(stagedFile) : Next
                    Directory.Delete(stagingFolder)
                End If
            End Try
        End Function

        ' For each transparent pixel within the padding, find the nearest covered pixel.
        Private Shared Function EdgeOwners(pixels As Byte(), width As Integer, height As Integer, bytes As Integer,
                                           padding As Integer, cancellation As CancellationToken) As Integer()
            ' owners(p) is the covered pixel whose colour p takes: p itself if covered, or -1 if p
            ' is left untouched.
            Dim owners = New Integer(width * height - 1) {}
            ' frontier is a queue that cannot overflow, because each pixel is queued at most once,
            ' when its owner is first set.
            Dim frontier = New Integer(owners.Length - 1) {}
            Array.Fill(owners, -1)
            Dim count = 0
            For i = 0 To owners.Length - 1
                If i Mod width = 0 Then cancellation.ThrowIfCancellationRequested()
                ' Coverage is alpha: the little-endian 16-bit value in bytes 6 and 7 for 8-byte
                ' pixels, or byte 3 otherwise.
                If (If(bytes = 8, CInt(pixels(i * bytes + 6)) Or (CInt(pixels(i * bytes + 7)) << 8), CInt(pixels(i * bytes + 3)))) > 0 Then _
                    owners(i) = i : frontier(count) = i : count += 1
            Next
            Dim current = 0
            ' Each ring handles only the pixels queued before it began, so ring r reaches pixels r
            ' four-neighbour steps from coverage. With padding 2, a pixel three steps away keeps
            ' owner -1. Nearest means fewest steps, with ties going to the source queued first.
            For ring = 1 To padding
                cancellation.ThrowIfCancellationRequested()
                Dim last = count
                While current < last
                    Dim pixel = frontier(current) : current += 1
                    Dim x = pixel Mod width, y = pixel \ width
                    For n = 0 To 3
                        Dim nx = x + (If(n = 0, -1, If(n = 1, 1, 0)))
                        Dim ny = y + (If(n = 2, -1, If(n = 3, 1, 0)))
                        If nx >= 0 AndAlso nx < width AndAlso ny >= 0 AndAlso ny < height Then
                            Dim q = ny * width + nx
                            ' A pixel keeps the first owner that reaches it; later rings never
                            ' overwrite it.
                            If owners(q) < 0 Then owners(q) = owners(pixel) : frontier(count) = q : count += 1
                        End If
                    Next
                End While
            Next
            Return owners
        End Function

        Private Shared Sub ExtendColour(pixels As Byte(), bytes As Integer, owners As Integer(), cancellation As CancellationToken)
            For i = 0 To owners.Length - 1
                If i Mod 65536 = 0 Then cancellation.ThrowIfCancellationRequested()
                ' Only RGB is copied, since bytes * 3 \ 4 is 3 for 4-byte pixels and 6 for 8-byte
                ' ones, so padded pixels keep zero alpha. Owners are covered pixels and are never
                ' written, so the order of the copies does not matter.
                If owners(i) >= 0 AndAlso owners(i) <> i Then _
                    Buffer.BlockCopy(pixels, owners(i) * bytes, pixels, i * bytes, bytes * 3 \ 4)
            Next
        End Sub

        Private Shared Sub SavePng(path As String, source As Byte(), width As Integer, height As Integer, sixteen As Boolean, channel As Integer)
            Dim image As BitmapSource
            If sixteen Then
                ' The 16-bit height plane goes to WPF unchanged as Rgba64 with an 8-byte-per-pixel
                ' stride; channel is ignored for it.
                image = BitmapSource.Create(width, height, 96, 96, PixelFormats.Rgba64, Nothing, source, width * 8)
            Else
                Dim native = New Byte(source.Length - 1) {}
                For i = 0 To source.Length - 1 Step 4
                    ' Source pixels are RGBA, while Bgra32 expects B, G, R, A, so with channel -1
                    ' bytes 2, 1 and 0 are swapped into place. With channel 0 to 2 that one byte
                    ' fills all three colour slots, giving a grey image such as roughness from the
                    ' ORM green. Alpha is always kept.
                    native(i) = source(i + (If(channel < 0, 2, channel))) : native(i + 1) = source(i + (If(channel < 0, 1, channel))) : native(i + 2) = source(i + (If(channel < 0, 0, channel))) : native(i + 3) = source(i + 3)
                Next
                image = BitmapSource.Create(width, height, 96, 96, PixelFormats.Bgra32, Nothing, native, width * 4)
            End If
            Dim encoder = New PngBitmapEncoder()
            encoder.Frames.Add(BitmapFrame.Create(image))
            Using stream = File.Create(path)
                encoder.Save(stream)
            End Using
        End Sub

    End Class

End Namespace
