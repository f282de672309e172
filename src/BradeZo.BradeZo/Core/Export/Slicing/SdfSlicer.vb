Imports System.Numerics
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports BradeZo.BradeZo.Core.SDF.Evaluation
Imports BradeZo.BradeZo.Utils.Math

Namespace Core.Export.Slicing

    ''' <summary>
    ''' Slices a distance field into 3D printing toolpaths. Shells are contours of the field; infill
    ''' is fill lines clipped to the solid, so quality follows the line width and never a triangle
    ''' count. The field is sampled blockwise, which skips whole blocks far from the surface.
    ''' Layers are independent, so they are sliced in parallel.
    ''' </summary>
    Public NotInheritable Class SdfSlicer

        ''' <summary>
        ''' Samples per block side. BlockMiddle and BlockReach hard-code 3.5, the middle of samples
        ''' 0 to 7, so they must change with this value.
        ''' </summary>
        Private Const BlockSize As Integer = 8
        Private Const MaxGrid As Integer = 3000

        Private Sub New()
        End Sub

        ''' <summary>Slices the scene and estimates what printing it will take.</summary>
        Public Shared Function Slice(scene As CompiledScene, settings As SliceSettings, Optional cancellation As Threading.CancellationToken = Nothing) As SliceResult
            If scene Is Nothing Then Throw New ArgumentNullException(NameOf(scene))
            If settings Is Nothing Then Throw New ArgumentNullException(NameOf(settings))
            Dim problem = settings.ValidationError()
            If problem IsNot Nothing Then Throw New ArgumentException(problem)

            Dim bounds = scene.GetBounds()
            If Not bounds.IsFinite Then bounds = scene.LooseBounds
            If Not bounds.IsFinite Then Throw New InvalidOperationException("The scene needs a finite size to be sliced.")
            bounds = Global.BradeZo.BradeZo.Core.Export.MeshGeneration.AdaptiveTangentSurfingExporter.FitBounds(scene, bounds)

            Dim result As New SliceResult()
            Dim sliceFrame As New Frame(scene, settings, bounds, cancellation)
            result.Warnings.AddRange(sliceFrame.Warnings)

            ' Every layer is independent, so they are sliced in parallel.
            Dim layerCount = sliceFrame.Tops.Length
            Dim layers(layerCount - 1) As SliceLayer
            ' A cancelled token makes Parallel.For throw OperationCanceledException.
            Parallel.For(0, layerCount,
                         New ParallelOptions With {.CancellationToken = cancellation},
                         Sub(index As Integer) layers(index) = New LayerSlicer(sliceFrame, index).Run())

            ' Empty layers below and above the part are dropped, and the heights are shifted so
            ' the lowest kept layer sits on the bed.
            Dim first = Array.FindIndex(layers, Function(layer) layer IsNot Nothing)
            Dim last = Array.FindLastIndex(layers, Function(layer) layer IsNot Nothing)
            If first < 0 Then Throw New InvalidOperationException("Nothing in the scene is solid enough to print at this line width.")

            ' The brim and the skirt go around the lowest layer only.
            If settings.BrimWidth > 0 OrElse settings.SkirtLoops > 0 Then
                ' The brim or skirt goes first in the lowest layer's paths, so it prints before
                ' the part.
                layers(first).Paths.InsertRange(0, New LayerSlicer(sliceFrame, first).Surround())
            End If

            ' This is the bottom of the first kept layer. For example, with 0.2 mm layers and
            ' index 2 kept first, its top of 0.6 mm less 0.2 mm gives 0.4 mm, so that layer prints
            ' at Z 0.2.
            Dim baseHeight = sliceFrame.Tops(first) - sliceFrame.Heights(first)
            Dim previous? As Vector2 = Nothing
            ' These start inverted so the first point sets both. If they stay inverted, there was
            ' no outer wall.
            Dim boundsMin = New Vector2(Single.MaxValue)
            Dim boundsMax = New Vector2(Single.MinValue)
            Dim filamentByTool As New List(Of Double)()

            For index = first To last
                ' An empty layer between kept ones becomes an empty layer, so Z keeps climbing
                ' through the gap.
                Dim layer = If(layers(index), New SliceLayer())
                layer.Z = sliceFrame.Tops(index) - baseHeight
                layer.Height = sliceFrame.Heights(index)
                For Each path In layer.Paths
                    Dim length = path.Length
                    Dim filament = length * FilamentPerMillimetre(settings, layer.Height, path.Kind)
                    result.ExtrudedLength += length
                    result.FilamentLength += filament
                    While filamentByTool.Count <= path.Tool
                        filamentByTool.Add(0)
                    End While
                    filamentByTool(path.Tool) += filament
                    ' Counting from the first kept layer gives that layer the first layer speed.
                    result.PrintSeconds += length / SpeedOf(settings, index - first, path.Kind)
                    If previous.HasValue Then
                        result.PrintSeconds += Vector2.Distance(previous.Value, path.Points(0)) / settings.TravelSpeed
                    End If
                    ' A closed path ends where it began.
                    previous = If(path.Closed, path.Points(0), path.Points(path.Points.Length - 1))

                    ' The part's size is measured over its outer walls.
                    If path.Kind = ToolPathKind.OuterWall Then
                        For Each point In path.Points
                            boundsMin = Vector2.Min(boundsMin, point)
                            boundsMax = Vector2.Max(boundsMax, point)
                        Next
                    End If
                Next
                result.Layers.Add(layer)
            Next
            result.FilamentByTool = filamentByTool.ToArray()

            ' Without any outer wall the size falls back to the scene's scaled bounds.
            Dim specified = bounds.Size * settings.Scale
            ' Outer wall centrelines lie half a line inside the edge on each side, so a line width
            ' is added back. For example, a 20 mm span of centrelines with a 0.4 mm line gives
            ' 20.4 mm.
            result.Size = If(boundsMax.X >= boundsMin.X,
                             New Vector3(boundsMax.X - boundsMin.X + settings.LineWidth, boundsMax.Y - boundsMin.Y + settings.LineWidth, result.Layers(result.Layers.Count - 1).Z),
                             New Vector3(specified.X, specified.Z, result.Layers(result.Layers.Count - 1).Z))

            If result.Size.X > settings.BedWidth OrElse result.Size.Y > settings.BedDepth Then
                result.Warnings.Add($"The model ({result.Size.X:0.#} x {result.Size.Y:0.#} mm) is larger than the bed.")
            ElseIf Math.Abs(settings.OffsetX) + result.Size.X / 2 > settings.BedWidth / 2 OrElse
                   Math.Abs(settings.OffsetY) + result.Size.Y / 2 > settings.BedDepth / 2 Then
                result.Warnings.Add("The model reaches over the edge of the bed where it is placed.")
            End If
            If filamentByTool.Count > 1 Then
                result.Warnings.Add("More than one extruder is used: there is no purge tower, so prime each tool in your start G-code or expect a little colour bleed after a change.")
            End If
            Return result
        End Function

        Private Shared Function FilamentPerMillimetre(settings As SliceSettings, layerHeight As Single, kind As ToolPathKind) As Double
            ' This is the extruded cross-section, line width × layer height, over the filament's
            ' cross-section. For example, 0.4 × 0.2 = 0.08 mm² over about 2.405 mm² for 1.75 mm
            ' filament gives about 0.033 mm of filament per mm.
            Return settings.Flow * (If(kind = ToolPathKind.Bridge, settings.BridgeFlow, 1)) * settings.LineWidth * layerHeight /
                   (Math.PI * settings.FilamentDiameter * settings.FilamentDiameter / 4)
        End Function

        Private Shared Function SpeedOf(settings As SliceSettings, layer As Integer, kind As ToolPathKind) As Single
            ' The first layer speed overrides every kind, bridges included.
            Return If(layer = 0, settings.FirstLayerSpeed,
                      If(kind = ToolPathKind.Bridge, settings.BridgeSpeed,
                         If(kind = ToolPathKind.OuterWall, settings.OuterWallSpeed, settings.PrintSpeed)))
        End Function

        ''' <summary>Writes the sliced part as Marlin style G-code, with retractions and fan control.</summary>
        Public Shared Sub WriteGcode(result As SliceResult, settings As SliceSettings, path As String)
            If result Is Nothing Then Throw New ArgumentNullException(NameOf(result))
            ' Invariant culture keeps the decimal point a '.', whatever the machine's locale.
            Dim num As Func(Of Double, String) = Function(value) value.ToString("0.###", CultureInfo.InvariantCulture)
            ' Line ends become LF to match the writer, and the {nozzle} and {bed} placeholders
            ' take the set temperatures.
            Dim substitute As Func(Of String, String) = Function(code) code.Replace(vbCrLf, vbLf).Replace("{nozzle}", settings.NozzleTemperature.ToString(CultureInfo.InvariantCulture)).Replace("{bed}", settings.BedTemperature.ToString(CultureInfo.InvariantCulture)).TrimEnd()
            ' No byte-order mark, so the first G-code line starts the file.
            Using writer As New StreamWriter(path, False, New UTF8Encoding(False))
                writer.NewLine = vbLf
                writer.WriteLine("; Sliced from the distance field by BradeZo, with no mesh in between")
                writer.WriteLine($"; {result.Layers.Count} layers up to {num(settings.LayerHeight)} mm, line {num(settings.LineWidth)} mm, {settings.Perimeters} walls, infill {num(settings.InfillDensity * 100)}%")
                writer.WriteLine($"; model {num(result.Size.X)} x {num(result.Size.Y)} x {num(result.Size.Z)} mm, filament {num(result.FilamentLength)} mm, about {num(result.PrintSeconds / 60)} min")

                If String.IsNullOrWhiteSpace(settings.StartGcode) Then
                    ' M140 and M104 start both heaters at once, and M190 and M109 then wait for
                    ' each to reach its temperature.
                    writer.WriteLine($"M140 S{settings.BedTemperature}")
                    writer.WriteLine($"M104 S{settings.NozzleTemperature}")
                    writer.WriteLine($"M190 S{settings.BedTemperature}")
                    writer.WriteLine($"M109 S{settings.NozzleTemperature}")
                    writer.WriteLine("G21")
                    writer.WriteLine("G28")
                Else
                    writer.WriteLine("; start G-code")
                    writer.WriteLine(substitute(settings.StartGcode))
                End If
                ' Absolute positions and absolute extrusion from E0 apply even after custom start
                ' code, because every E written below is a running total.
                writer.WriteLine("G90")
                writer.WriteLine("M82")
                writer.WriteLine("G92 E0")
                writer.WriteLine("M107")

                Dim filament = 0.0R
                Dim lastPoint? As Vector2 = Nothing
                Dim retracted = False
                Dim currentTool = -1
                ' Tools that were pulled back when they were last put down.
                Dim parked As New HashSet(Of Integer)()
                Dim multiTool = result.FilamentByTool.Length > 1
                Dim fanValue = 0
                ' FanSpeed is a fraction of the PWM range. For example, 0.6 gives S153.
                Dim fanMax As Integer = CInt(MathF.Round(settings.FanSpeed * 255))

                For index = 0 To result.Layers.Count - 1
                    Dim layer = result.Layers(index)
                    writer.WriteLine($";LAYER:{index}")
                    ' The fan comes on with the second layer.
                    If index = 1 AndAlso fanMax > 0 Then
                        writer.WriteLine($"M106 S{fanMax}")
                        fanValue = fanMax
                    End If
                    ' Speeds are in mm/s, and G-code F is in mm/min.
                    writer.WriteLine($"G1 Z{num(layer.Z)} F{num(settings.TravelSpeed * 60)}")
                    For Each toolPath In layer.Paths
                        Dim start = toolPath.Points(0)
                        Dim speed = SpeedOf(settings, index, toolPath.Kind) * 60
                        Dim perMillimetre = FilamentPerMillimetre(settings, layer.Height, toolPath.Kind)

                        ' A tool change retracts the old tool and resets the filament count for
                        ' the new one.
                        If multiTool AndAlso toolPath.Tool <> currentTool Then
                            If currentTool >= 0 AndAlso settings.Retraction > 0 AndAlso Not retracted Then
                                ' The outgoing tool retracts before the change, unless it is
                                ' already pulled back.
                                writer.WriteLine($"G1 E{num(filament - settings.Retraction)} F2100")
                            End If
                            If currentTool >= 0 AndAlso settings.Retraction > 0 Then parked.Add(currentTool)
                            currentTool = toolPath.Tool
                            writer.WriteLine($"T{currentTool}")
                            ' With absolute extrusion, each tool's E count restarts at zero
                            ' together with the filament total, plus any retraction still to
                            ' be made up.
                            writer.WriteLine("G92 E0")
                            filament = 0
                            retracted = False
                            ' A tool pulled back when it was last put down starts retracted,
                            ' so the move to its first path primes it again.
                            If parked.Remove(currentTool) Then
                                filament = settings.Retraction
                                retracted = True
                            End If
                        End If

                        ' A long move is made with the filament pulled back, so the nozzle does
                        ' not drip over the part.
                        If settings.Retraction > 0 AndAlso Not retracted AndAlso
                           lastPoint.HasValue AndAlso Vector2.Distance(lastPoint.Value, start) > 2 * settings.LineWidth Then
                            ' The retraction is written as an absolute E below the running total.
                            ' The unretract returns exactly to the total, so the count never
                            ' drifts.
                            writer.WriteLine($"G1 E{num(filament - settings.Retraction)} F2100")
                            If settings.ZHop > 0 Then writer.WriteLine($"G1 Z{num(layer.Z + settings.ZHop)} F{num(settings.TravelSpeed * 60)}")
                            retracted = True
                        End If

                        writer.WriteLine($"G0 X{num(start.X)} Y{num(start.Y)} F{num(settings.TravelSpeed * 60)}")
                        If retracted Then
                            If settings.ZHop > 0 Then writer.WriteLine($"G1 Z{num(layer.Z)} F{num(settings.TravelSpeed * 60)}")
                            writer.WriteLine($"G1 E{num(filament)} F2100")
                            retracted = False
                        End If

                        ' The fan runs at full speed for bridges, since they need to hold in free
                        ' air, and stays off on the first layer, for the bed to keep its grip.
                        Dim need = If(toolPath.Kind = ToolPathKind.Bridge, 255,
                                   If(index = 0, 0, fanMax))
                        If need <> fanValue Then
                            writer.WriteLine(If(need = 0, "M107", $"M106 S{need}"))
                            fanValue = need
                        End If

                        writer.WriteLine($"; {toolPath.Kind}")
                        Dim last = start
                        ' A closed path of n points runs to index n, which wraps to point 0 and
                        ' closes the loop. An open path stops at its last point.
                        For pointIndex = 1 To toolPath.Points.Length - If(toolPath.Closed, 0, 1)
                            Dim point = toolPath.Points(pointIndex Mod toolPath.Points.Length)
                            filament += Vector2.Distance(last, point) * perMillimetre
                            ' E gets five decimals, since per-segment amounts are small.
                            writer.WriteLine($"G1 X{num(point.X)} Y{num(point.Y)} E{filament.ToString("0.#####", CultureInfo.InvariantCulture)} F{num(speed)}")
                            last = point
                        Next
                        lastPoint = last
                    Next
                Next

                ' Retract on the way out, then let go of the head and switch everything off.
                writer.WriteLine($"G1 E{num(filament - Math.Max(settings.Retraction, 1))} F2100")
                If String.IsNullOrWhiteSpace(settings.EndGcode) Then
                    ' Z is raised 10 mm relative to where it stopped, then positioning goes back
                    ' to absolute.
                    writer.WriteLine("G91")
                    writer.WriteLine("G1 Z10 F600")
                    writer.WriteLine("G90")
                    writer.WriteLine("M107")
                    writer.WriteLine("M104 S0")
                    writer.WriteLine("M140 S0")
                    writer.WriteLine("M84")
                Else
                    writer.WriteLine("; end G-code")
                    writer.WriteLine(substitute(settings.EndGcode))
                End If
            End Using
        End Sub

#Region "The frame: the field, sampled blockwise"

        Private NotInheritable Class Frame
            ''' <summary>The compiled scene.</summary>
            Public ReadOnly Scene As CompiledScene
            Public ReadOnly Settings As SliceSettings

            ''' <summary>The sampled cell in millimetres.</summary>
            Public ReadOnly Cell As Single
            ''' <summary>The number of samples in each direction, rounded up to whole blocks.</summary>
            Public ReadOnly Nx, Ny As Integer
            ''' <summary>The bed coordinate of sample (0, 0).</summary>
            Public ReadOnly Origin As Vector2

            ''' <summary>The distance past the part being looked for: the brim width or the skirt reach, in millimetres; 0 when neither is printed.</summary>
            Public ReadOnly Surround As Single

            ''' <summary>The height of the top of each layer and the thickness of each layer, both in millimetres.</summary>
            Public ReadOnly Tops, Heights As Single()

            ''' <summary>The tools in use, never empty.</summary>
            Public ReadOnly Tools As Integer()
            ''' <summary>The tool of every printing primitive, in id order; it parallels the ids that Evaluate returns.</summary>
            Public ReadOnly PrimitiveTools As IReadOnlyList(Of Integer)
            ''' <summary>The support blocks of every layer that holds any, or Nothing when there is none.</summary>
            Public ReadOnly Support As Boolean()()

            ''' <summary>Warnings about the detail chosen, raised while sizing the frame.</summary>
            Public ReadOnly Warnings As New List(Of String)

            Private ReadOnly _centre As Vector3
            Private ReadOnly _floor As Single
            Private ReadOnly _bed As Vector2

            Public Sub New(compiledScene As CompiledScene, sliceSettings As SliceSettings, bounds As BoundingBox, cancellation As Threading.CancellationToken)
                Me.Scene = compiledScene
                Me.Settings = sliceSettings
                _centre = bounds.Center
                _floor = bounds.Min.Y
                ' This is the bed point the scene's centre lands on: the bed centre plus the
                ' offset.
                _bed = New Vector2(sliceSettings.BedWidth, sliceSettings.BedDepth) * 0.5F + New Vector2(sliceSettings.OffsetX, sliceSettings.OffsetY)

                ' For example, a 0.4 mm line samples every 0.1 mm.
                Cell = sliceSettings.LineWidth / 4
                Surround = If(sliceSettings.BrimWidth > 0, sliceSettings.BrimWidth, If(sliceSettings.SkirtLoops > 0, sliceSettings.SkirtDistance + sliceSettings.SkirtLoops * sliceSettings.LineWidth, 0))
                ' The margin is two line widths on each side plus the brim or skirt reach on each
                ' side, so outlines never reach the grid edge.
                Dim extent = New Vector2(bounds.Size.X, bounds.Size.Z) * sliceSettings.Scale + New Vector2(4 * sliceSettings.LineWidth + 2 * Surround)
                Dim coarsened = False
                ' For example, 400 mm at 0.1 mm is 4000 samples, so the cell grows to 0.125 and
                ' then 0.15625 mm, which gives 2560.
                While MathF.Max(extent.X, extent.Y) / Cell > MaxGrid
                    Cell *= 1.25F
                    coarsened = True
                End While
                If coarsened Then Warnings.Add($"The model is large for this line width: outlines are sampled every {Cell:0.###} mm.")
                ' One block beyond the rounded-up count keeps a margin. For example, 20 mm at 0.1
                ' mm gives 25 blocks, plus 1 makes 26, which is 208 samples.
                Nx = CInt(MathF.Ceiling(extent.X / Cell / BlockSize) + 1) * BlockSize
                Ny = CInt(MathF.Ceiling(extent.Y / Cell / BlockSize) + 1) * BlockSize
                ' The grid is centred on the bed point under the scene's centre.
                Origin = _bed - New Vector2(Nx - 1, Ny - 1) * (Cell * 0.5F)

                PrimitiveTools = compiledScene.PrimitiveTools
                Tools = PrimitiveTools.Distinct().OrderBy(Function(tool) tool).ToArray()
                ' This is a one-element array holding tool 0, so Tools(0) always exists.
                If Tools.Length = 0 Then Tools = New Integer(0) {}

                ' The floor is raised until the lowest sampled height meets the solid, so the part
                ' stands on the bed; an empty solid fails here.
                Dim solid = (bounds.Max.Y - _floor) * sliceSettings.Scale
                ' Each miss raises the floor 0.05 mm in bed units, divided by the scale for scene
                ' units. After 60 misses, 3 mm, probing stops, and slicing goes on from there
                ' unless no height is left.
                Dim probed = 1
                Do
                    If AnyInside(0.05F) Then Exit Do
                    _floor += 0.05F / sliceSettings.Scale
                    solid -= 0.05F
                    probed += 1
                Loop While probed <= 60
                If solid <= 0 Then Throw New InvalidOperationException("Nothing in the scene is solid enough to print at this line width.")

                ' The first layer has its own height; every layer above takes the layer height,
                ' cut down where the surface leans, so that a slope keeps its detail.
                Dim topList As New List(Of Single) From {sliceSettings.FirstLayerHeight}
                Dim heightList As New List(Of Single) From {sliceSettings.FirstLayerHeight}
                Dim profile = If(sliceSettings.AdaptiveLayers, LeanProfile(solid, cancellation), Nothing)
                ' A top within 1% of a layer height of the part's top ends the stack, so no sliver
                ' layer is added.
                While topList(topList.Count - 1) < solid - 0.01F * sliceSettings.LayerHeight
                    Dim bottom = topList(topList.Count - 1)
                    Dim height = sliceSettings.LayerHeight
                    If profile IsNot Nothing Then
                        Dim lean As Single = 0
                        ' The profile holds half-layer steps covering this layer's span. For
                        ' example, with 0.2 mm layers and a bottom at 0.6, entries 6 to 8 are
                        ' read.
                        For sample = CInt(MathF.Floor(bottom / (sliceSettings.LayerHeight / 2))) To Math.Min(CInt(MathF.Ceiling((bottom + sliceSettings.LayerHeight) / (sliceSettings.LayerHeight / 2))), profile.Length - 1)
                            lean = MathF.Max(lean, profile(sample))
                        Next
                        ' For example, an AdaptiveStep of 0.1 with a lean of 2 gives 0.05 mm,
                        ' which is then held between MinLayerHeight and LayerHeight.
                        If lean > 0 Then height = Math.Clamp(sliceSettings.AdaptiveStep / lean, sliceSettings.MinLayerHeight, sliceSettings.LayerHeight)
                    End If
                    topList.Add(bottom + height)
                    heightList.Add(height)
                    ' Layer heights are known only here, and supports are found from them.
                    If topList.Count > 20000 Then Throw New InvalidOperationException("The model would take more than 20000 layers. Use a smaller scale or a higher layer.")
                End While
                Me.Tops = topList.ToArray()
                Me.Heights = heightList.ToArray()
                If sliceSettings.Supports Then Support = FindSupports(cancellation)
            End Sub

            Public ReadOnly Property BlocksX As Integer
                Get
                    Return Nx \ BlockSize
                End Get
            End Property

            Public ReadOnly Property BlocksY As Integer
                Get
                    Return Ny \ BlockSize
                End Get
            End Property

            ''' <summary>The bed coordinate of the middle of a block.</summary>
            Public Function BlockMiddle(bi As Integer, bj As Integer) As Vector2
                Return Origin + New Vector2(bi * BlockSize + 3.5F, bj * BlockSize + 3.5F) * Cell
            End Function

            ''' <summary>Half a block's diagonal plus one cell: the reach of a block's samples.</summary>
            Public ReadOnly Property BlockReach As Single
                Get
                    ' If the field changes no faster than distance, a block middle farther than
                    ' this from the surface puts all of the block's samples on one side of it.
                    ' SampleField and LeanProfile skip on that rule. 3.5 × √2 cells is half the
                    ' diagonal between the outer samples, and one cell is added as margin.
                    Return 3.5F * Cell * 1.4142135F + Cell
                End Get
            End Property

            Public Function Middle(index As Integer) As Single
                Return Tops(index) - Heights(index) * 0.5F
            End Function

            ''' <summary>The scene's point for a bed coordinate at a height.</summary>
            Public Function ScenePoint(bed As Vector2, height As Single) As Vector3
                Dim scale = Settings.Scale
                ' Bed X maps to scene X, bed Y to minus scene Z, and height to scene Y above the
                ' raised floor. Bed millimetres divide by the scale.
                Return New Vector3(_centre.X + (bed.X - _bed.X) / scale, _floor + height / scale, _centre.Z - (bed.Y - _bed.Y) / scale)
            End Function

            ''' <summary>The millimetre distance to the surface at a bed coordinate and a height.</summary>
            Public Function Field(bed As Vector2, height As Single) As Single
                Return Scene.GetDistance(ScenePoint(bed, height)) * Settings.Scale
            End Function

            ''' <summary>The millimetre distance to the surface and the tool of the part there.</summary>
            Public Function Field(bed As Vector2, height As Single, ByRef tool As Integer) As Single
                Dim surface = Scene.Evaluate(ScenePoint(bed, height))
                ' An id outside the table falls back to the first tool.
                tool = If(surface.PrimitiveId >= 0 AndAlso surface.PrimitiveId < PrimitiveTools.Count, PrimitiveTools(surface.PrimitiveId), Tools(0))
                Return surface.Distance * Settings.Scale
            End Function

            ''' <summary>Whether the middle of any block is inside the part at the given height.</summary>
            Private Function AnyInside(height As Single) As Boolean
                For bj = 0 To BlocksY - 1
                    For bi = 0 To BlocksX - 1
                        If Field(BlockMiddle(bi, bj), height) < 0 Then Return True
                    Next
                Next
                Return False
            End Function

            ''' <summary>How steeply the surface leans at every half layer of height: the largest ratio of the field's vertical change to its horizontal change.</summary>
            Private Function LeanProfile(height As Single, cancellation As Threading.CancellationToken) As Single()
                Dim half = Settings.LayerHeight / 2
                Dim profile(CInt(MathF.Ceiling(height / half)) + 2) As Single
                Parallel.For(0, profile.Length, New ParallelOptions With {.CancellationToken = cancellation},
                             Sub(index As Integer)
                                 Dim sampleHeight = index * half
                                 Dim lean As Single = 0
                                 ' Every second block is enough to gauge the slope.
                                 For bj = 0 To BlocksY - 1 Step 2
                                     For bi = 0 To BlocksX - 1 Step 2
                                         Dim bed = BlockMiddle(bi, bj)
                                         If MathF.Abs(Field(bed, sampleHeight)) > 2 * BlockReach Then Continue For
                                         ' Central differences over ±1 cell each span 2 cells, and
                                         ' the shared factor cancels in the ratio.
                                         Dim horizontal = New Vector2(Field(bed + New Vector2(Cell, 0), sampleHeight) - Field(bed - New Vector2(Cell, 0), sampleHeight),
                                                                      Field(bed + New Vector2(0, Cell), sampleHeight) - Field(bed - New Vector2(0, Cell), sampleHeight))
                                         Dim vertical = Field(bed, sampleHeight + Cell) - Field(bed, sampleHeight - Cell)
                                         Dim horizontalLength = horizontal.Length()
                                         ' Only points where the horizontal change is over a fifth
                                         ' of the whole count, so the ratio is at most √0.96 / 0.2
                                         ' ≈ 4.9. Near-flat tops and bottoms are left out.
                                         If horizontalLength > 0.2F * MathF.Sqrt(horizontalLength * horizontalLength + vertical * vertical) Then lean = MathF.Max(lean, MathF.Abs(vertical) / horizontalLength)
                                     Next
                                 Next
                                 profile(index) = lean
                             End Sub)
                Return profile
            End Function

            ''' <summary>For every layer, which blocks hold support, Nothing for a layer without any; Nothing overall when no support is needed or the model is too large for it.</summary>
            Private Function FindSupports(cancellation As Threading.CancellationToken) As Boolean()()
                Dim blockCount = BlocksX * BlocksY
                ' More than 400 million block-layer pairs skips supports entirely.
                If CLng(blockCount) * Tops.Length > 400000000L Then
                    Warnings.Add("The model is too large for supports at this line width; none were made.")
                    Return Nothing
                End If
                ' Which blocks hold solid at each layer, gauged at the middle of the layer.
                Dim solids(Tops.Length - 1)() As Boolean
                Parallel.For(0, Tops.Length, New ParallelOptions With {.CancellationToken = cancellation},
                             Sub(index As Integer)
                                 Dim mask(blockCount - 1) As Boolean
                                 For bj = 0 To BlocksY - 1
                                     For bi = 0 To BlocksX - 1
                                         mask(bj * BlocksX + bi) = Field(BlockMiddle(bi, bj), Middle(index)) < 0
                                     Next
                                 Next
                                 solids(index) = mask
                             End Sub)
                Dim supportMasks(Tops.Length - 1)() As Boolean
                Dim growing = New Boolean(blockCount - 1) {}
                Dim spreadable = New Boolean(blockCount - 1) {}
                ' For example, a 45° angle gives a slope of 1, so support may start only where no
                ' solid lies within one layer height around it.
                Dim slope = MathF.Tan(Settings.SupportAngle * 0.017453292F)
                Dim overhang = BlockReach * 0.5F + Settings.LineWidth
                Dim any = False
                ' The walk goes top down, from the second layer from the top. The top layer never
                ' gets support.
                For index = Tops.Length - 2 To 0 Step -1
                    cancellation.ThrowIfCancellationRequested()
                    Dim newGrowing = New Boolean(blockCount - 1) {}
                    Dim anyGrowing = False
                    For block = 0 To blockCount - 1
                        ' AndAlso binds tighter than OrElse, so a block goes on only if it carries
                        ' support from above or may start it, and it is not solid at this layer.
                        ' Otherwise it stops growing, so support never passes through the part.
                        If Not growing(block) AndAlso Not spreadable(block) OrElse solids(index)(block) Then
                            growing(block) = False
                            Continue For
                        End If
                        ' A block that carries support from above, or may start it, and holds no
                        ' solid here keeps growing; it is supported at this layer unless solid
                        ' lies within the overhang distance around it.
                        growing(block) = True
                        Dim bed = BlockMiddle(block Mod BlocksX, block \ BlocksX)
                        Dim hanging = True
                        For direction = 0 To 3
                            Dim angle = direction * MathF.PI / 2
                            If Field(bed + New Vector2(MathF.Cos(angle), MathF.Sin(angle)) * overhang, Middle(index)) < 0 Then
                                hanging = False
                                Exit For
                            End If
                        Next
                        ' Growing stays set even when solid lies nearby, so the column goes on
                        ' below and prints again where it hangs free. Only hanging blocks are
                        ' printed at this layer.
                        newGrowing(block) = hanging
                        anyGrowing = anyGrowing OrElse hanging
                    Next
                    If anyGrowing Then
                        supportMasks(index) = newGrowing
                        any = True
                    End If
                    ' Where the layer above is solid and this one is not, support may start,
                    ' unless this layer's solid lies within the slope's reach of the block.
                    Dim spread = Heights(index + 1) * slope
                    For block = 0 To blockCount - 1
                        spreadable(block) = False
                        If solids(index + 1)(block) AndAlso Not solids(index)(block) Then
                            Dim bed = BlockMiddle(block Mod BlocksX, block \ BlocksX)
                            Dim holds = False
                            For direction = 0 To 7
                                Dim angle = direction * MathF.PI / 4
                                If Field(bed + New Vector2(MathF.Cos(angle), MathF.Sin(angle)) * spread, Middle(index)) < 0 Then
                                    holds = True
                                    Exit For
                                End If
                            Next
                            spreadable(block) = Not holds
                        End If
                    Next
                Next
                ' Nothing when no layer needs support, so Run skips support entirely.
                Return If(any, supportMasks, Nothing)
            End Function
        End Class

#End Region

#Region "One layer, sliced"

        ''' <summary>Slices one layer: the insets to the surface and the fill between them.</summary>
        Private NotInheritable Class LayerSlicer
            Private ReadOnly _frame As Frame
            Private ReadOnly _settings As SliceSettings
            Private ReadOnly _index As Integer
            Private ReadOnly _height, _thickness As Single

            ''' <summary>The sampled cell and grid of this layer's frame, kept local for speed.</summary>
            Private ReadOnly _cell As Single
            Private ReadOnly _nx, _ny As Integer

            ''' <summary>The sampled field of this layer, in bed coordinates.</summary>
            Private _field As Single()
            ''' <summary>Which tool each sample belongs to; Nothing when one tool prints it.</summary>
            Private _owner As Byte()
            ''' <summary>The extent of the tool being sliced now; _field when only one tool prints the layer.</summary>
            Private _part As Single()
            ''' <summary>The distance from each sample to the measured outline: negative inside the part.</summary>
            Private _inset As Single()
            Private _reach As Single
            ''' <summary>The fill kind of every block, worked out when first asked for; 0 until then.</summary>
            Private _skin As Byte()

            Public Sub New(sliceFrame As Frame, index As Integer)
                _frame = sliceFrame
                _settings = sliceFrame.Settings
                _index = index
                _height = sliceFrame.Middle(index)
                _thickness = sliceFrame.Heights(index)
                _cell = sliceFrame.Cell
                _nx = sliceFrame.Nx
                _ny = sliceFrame.Ny
            End Sub

            ''' <summary>The bed coordinate of a sample of this layer's grid.</summary>
            Private Function Node(i As Integer, j As Integer) As Vector2
                Return _frame.Origin + New Vector2(CSng(i), CSng(j)) * _cell
            End Function

            ''' <summary>The brim or skirt loops around the part's outline on this layer, printed by the first tool.</summary>
            Public Function Surround() As List(Of ToolPath)
                Dim result As New List(Of ToolPath)()
                If Not SampleField() Then Return result

                Dim outline = Contours(_field, 0)
                If outline.Count = 0 Then Return result

                Dim line = _settings.LineWidth
                ' MeasureInset signs its result by _part, so _part must be set first.
                _part = _field
                ' The inset is measured as far as the outermost loop reaches.
                MeasureInset(outline, _frame.Surround + line)

                Dim hasBrim = _settings.BrimWidth > 0
                ' A brim gets ceil(width / line) loops, for example 13 for 5 mm at 0.4 mm. Loops
                ' are made outermost first.
                For [loop] = (If(hasBrim, CInt(MathF.Ceiling(_settings.BrimWidth / line)), _settings.SkirtLoops)) - 1 To 0 Step -1
                    Dim ring As New List(Of ToolPath)()
                    ' Loop centrelines are one line apart, starting half a line out, and a skirt
                    ' starts SkirtDistance farther out.
                    For Each contour In Contours(_inset, (If(hasBrim, 0, _settings.SkirtDistance)) + ([loop] + 0.5F) * line)
                        ' Only loops with a positive winding are kept.
                        Dim area As Single = 0
                        For point = 0 To contour.Length - 1
                            Dim current = contour(point)
                            Dim ahead = contour((point + 1) Mod contour.Length)
                            ' The sum is twice the signed area of the contour.
                            area += current.X * ahead.Y - current.Y * ahead.X
                        Next
                        Dim loopPoints = Simplify(contour, True)
                        If area > 0 AndAlso loopPoints.Length >= 3 Then ring.Add(New ToolPath(loopPoints, ToolPathKind.Skirt, True, _frame.Tools(0)))
                    Next
                    ' Each ring starts near where the previous one began.
                    result.AddRange(Ordered(ring, If(result.Count = 0, CType(Nothing, Vector2?), result(result.Count - 1).Points(0))))
                Next
                Return result
            End Function

            Public Function Run() As SliceLayer
                Dim layer As New SliceLayer()

                ' Support lines come first, over the blocks the frame marked for this layer.
                Dim support = If(_frame.Support Is Nothing, Nothing, _frame.Support(_index))
                If support IsNot Nothing Then
                    layer.Paths.AddRange(SupportLines(support))
                End If

                If SampleField() Then
                    ' The skin kinds are worked out fresh for each layer, and 0 means not yet
                    ' known.
                    ReDim _skin(_frame.BlocksX * _frame.BlocksY - 1)

                    ' Each tool prints its own part of the layer: the other parts are masked out,
                    ' so every tool walls and fills its own material separately.
                    For Each tool In _frame.Tools
                        SliceTool(tool, layer)
                    Next
                End If

                ' Nothing marks an empty layer, which Slice trims from the ends.
                Return If(layer.Paths.Count = 0, Nothing, layer)
            End Function

            ''' <summary>Prints one tool's share of the layer.</summary>
            Private Sub SliceTool(tool As Integer, layer As SliceLayer)
                If _frame.Tools.Length = 1 Then
                    _part = _field
                Else
                    ReDim _part(_field.Length - 1)
                    Dim present = False
                    For sample = 0 To _field.Length - 1
                        Dim owned = _field(sample) < 0 AndAlso _owner(sample) = tool
                        ' Samples inside another tool's part are flipped to the same distance
                        ' outside, for example -0.3 becomes +0.3. The zero contour then follows
                        ' only this tool's material, though the values are no longer true
                        ' distances.
                        _part(sample) = If(owned OrElse _field(sample) >= 0, _field(sample), -_field(sample))
                        present = present OrElse owned
                    Next
                    If Not present Then Return
                End If
                Dim outline = Contours(_part, 0)
                If outline.Count = 0 Then Return
                ' The reach passes the innermost wall, centred at (walls - 0.5) lines, and the
                ' fill edge at (walls - 0.15) lines. For example, 3 walls of 0.4 mm reach 1.8 mm.
                MeasureInset(outline, (_settings.Perimeters + 1.5F) * _settings.LineWidth)
                Dim line = _settings.LineWidth
                ' Each group is ordered from the start of the last path added, which for a closed
                ' path is also where it ends.
                Dim lastStart = Function() If(layer.Paths.Count <> 0, layer.Paths(layer.Paths.Count - 1).Points(0), New Vector2?())

                ' The shells reach in; they print outside in, or inside out when asked.
                For n = 0 To _settings.Perimeters - 1
                    Dim shell = If(_settings.OuterWallFirst, n, _settings.Perimeters - 1 - n)
                    Dim shellPaths As New List(Of ToolPath)()
                    ' Wall n is centred (n + 0.5) lines inside the outline.
                    For Each contour In Contours(_inset, -(shell + 0.5F) * line)
                        Dim points = Simplify(contour, True)
                        If points.Length >= 3 Then shellPaths.Add(New ToolPath(points, If(shell = 0, ToolPathKind.OuterWall, ToolPathKind.InnerWall), True, tool))
                    Next
                    layer.Paths.AddRange(Ordered(shellPaths, lastStart()))
                Next

                ' Bridges, solid fill and line infill turn by a quarter turn on every other layer.
                Dim angle = _settings.InfillAngle * 0.017453292F
                ' Odd layers turn the fill a quarter turn from even ones.
                Dim side = If(_index Mod 2 = 0, 0F, MathF.PI / 2)
                ' Bridges and solid skins are filled only when top or bottom layers are asked for.
                Dim skinned = _settings.TopLayers > 0 OrElse _settings.BottomLayers > 0
                If skinned Then layer.Paths.AddRange(Fill(angle + side, line, 3, ToolPathKind.Bridge, tool))
                If skinned OrElse _settings.InfillDensity >= 0.99F Then layer.Paths.AddRange(Fill(angle + side, line, 2, ToolPathKind.Solid, tool))
                If _settings.InfillDensity > 0 AndAlso _settings.InfillDensity < 0.99F Then
                    Select Case _settings.InfillPattern
                        Case InfillPattern.Grid
                            For direction = 0 To 1
                                ' Each direction carries half the density. For example, 20% with
                                ' 0.4 mm lines spaces each set 4 mm apart.
                                layer.Paths.AddRange(Fill(angle + direction * MathF.PI / 2, 2 * line / _settings.InfillDensity, 1, ToolPathKind.Infill, tool))
                            Next
                        Case InfillPattern.Triangles
                            For direction = 0 To 2
                                ' Three directions, each carrying a third of the density.
                                layer.Paths.AddRange(Fill(angle + direction * MathF.PI / 3, 3 * line / _settings.InfillDensity, 1, ToolPathKind.Infill, tool))
                            Next
                        Case Else
                            layer.Paths.AddRange(Fill(angle + side, line / _settings.InfillDensity, 1, ToolPathKind.Infill, tool))
                    End Select
                End If
            End Sub

            ''' <summary>Fills the field over the layer's grid, marking inside samples, and tells whether anything is inside.</summary>
            Private Function SampleField() As Boolean
                ReDim _field(_nx * _ny - 1)
                Dim multiTool = _frame.Tools.Length > 1
                If multiTool Then ReDim _owner(_nx * _ny - 1)
                ' A block whose middle is farther from the surface than the block's reach is
                ' settled as a block, not sample by sample.
                Dim reach = _frame.BlockReach
                Dim inside = False
                For bj = 0 To _frame.BlocksY - 1
                    For bi = 0 To _frame.BlocksX - 1
                        Dim owner = 0
                        Dim middle = If(multiTool, _frame.Field(_frame.BlockMiddle(bi, bj), _height, owner), _frame.Field(_frame.BlockMiddle(bi, bj), _height))
                        ' The absolute value settles blocks wholly inside as well as wholly
                        ' outside.
                        Dim wholeOutside = MathF.Abs(middle) > reach
                        If middle < 0 Then inside = True
                        For j = bj * BlockSize To bj * BlockSize + BlockSize - 1
                            For i = bi * BlockSize To bi * BlockSize + BlockSize - 1
                                Dim sample = j * _nx + i
                                If wholeOutside Then
                                    ' Such a block takes a saturated value and the tool of its middle.
                                    _field(sample) = If(middle < 0, -1000000000.0F, 1000000000.0F)
                                Else
                                    _field(sample) = If(multiTool, _frame.Field(Node(i, j), _height, owner), _frame.Field(Node(i, j), _height))
                                    If _field(sample) < 0 Then inside = True
                                End If
                                ' CByte throws OverflowException for values over 255, so tool
                                ' numbers must fit in a byte.
                                If multiTool Then _owner(sample) = CByte(owner)
                            Next
                        Next
                    Next
                Next
                Return inside
            End Function

            ''' <summary>Measures, for every sample, the distance to the nearest point of the contours, negative inside the part.</summary>
            Private Sub MeasureInset(outline As List(Of Vector2()), reach As Single)
                _reach = reach
                ReDim _inset(_nx * _ny - 1)
                ' Samples farther than the reach keep the reach, so insets are true only within
                ' it.
                Array.Fill(_inset, _reach)
                Dim search = CInt(MathF.Ceiling(_reach / _cell))
                For Each contour In outline
                    For pointIndex = 0 To contour.Length - 1
                        Dim point = contour(pointIndex)
                        Dim ahead = contour((pointIndex + 1) Mod contour.Length)
                        Dim delta = ahead - point
                        Dim lo = (Vector2.Min(point, ahead) - _frame.Origin) / _cell
                        Dim hi = (Vector2.Max(point, ahead) - _frame.Origin) / _cell
                        ' The floor keeps a zero-length segment from dividing by zero.
                        Dim lengthSquared = MathF.Max(delta.LengthSquared(), 1.0E-12F)
                        For j = Math.Max(CInt(MathF.Floor(lo.Y)) - search, 0) To Math.Min(CInt(MathF.Ceiling(hi.Y)) + search, _ny - 1)
                            For i = Math.Max(CInt(MathF.Floor(lo.X)) - search, 0) To Math.Min(CInt(MathF.Ceiling(hi.X)) + search, _nx - 1)
                                Dim along = Node(i, j) - point
                                Dim distance = (along - delta * Math.Clamp(Vector2.Dot(along, delta) / lengthSquared, 0F, 1F)).Length()
                                If distance < _inset(j * _nx + i) Then _inset(j * _nx + i) = distance
                            Next
                        Next
                    Next
                Next
                For sample = 0 To _inset.Length - 1
                    If _part(sample) < 0 Then _inset(sample) = -_inset(sample)
                Next
            End Sub

            ''' <summary>The contours where the field crosses the level, by marching squares.</summary>
            Private Function Contours(values As Single(), level As Single) As List(Of Vector2())
                Dim points As New Dictionary(Of Integer, Vector2)()
                Dim links As New Dictionary(Of Integer, Integer)()
                ' Each crossing is keyed by the sample at the start of its edge and the edge's
                ' direction, so neighbouring cells share their crossing points.
                Dim connect = Sub(i As Integer, j As Integer, fromEdge As Integer, toEdge As Integer)
                                  Dim sides(1) As Integer
                                  For e = 0 To 1
                                      Dim edge = If(e = 0, fromEdge, toEdge)
                                      Dim x = i + (If(edge = 1, 1, 0))
                                      Dim y = j + (If(edge = 2, 1, 0))
                                      Dim horizontal = edge = 1 OrElse edge = 3
                                      ' Edges are 0 at j, 1 at i+1, 2 at j+1 and 3 at i. The key
                                      ' is the edge's first sample times 2, plus 1 for edges 1 and
                                      ' 3, which run toward j+1. Two cells sharing an edge
                                      ' therefore share its key and point.
                                      Dim code = (y * _nx + x) * 2 + If(horizontal, 1, 0)
                                      sides(e) = code
                                      If Not points.ContainsKey(code) Then
                                          Dim startValue = values(y * _nx + x)
                                          Dim endValue = values(If(horizontal, (y + 1) * _nx + x, y * _nx + x + 1))
                                          Dim fraction = Math.Clamp((level - startValue) / (endValue - startValue), 0F, 1F)
                                          points(code) = Node(x, y) + (If(horizontal, New Vector2(0, fraction), New Vector2(fraction, 0))) * _cell
                                      End If
                                  Next
                                  ' Each crossing is the start of at most one link, so the links
                                  ' form chains. A configuration and its complement link the same
                                  ' edges in reverse, so every loop winds the same way around the
                                  ' inside.
                                  links(sides(0)) = sides(1)
                              End Sub

                For j = 0 To _ny - 2
                    For i = 0 To _nx - 2
                        Dim v0 = values(j * _nx + i), v1 = values(j * _nx + i + 1)
                        Dim v2 = values((j + 1) * _nx + i + 1), v3 = values((j + 1) * _nx + i)
                        ' Bit 1 is corner (i, j), 2 is (i+1, j), 4 is (i+1, j+1) and 8 is (i,
                        ' j+1). A bit is set when the corner is below the level.
                        Dim configuration = (If(v0 < level, 1, 0)) Or (If(v1 < level, 2, 0)) Or (If(v2 < level, 4, 0)) Or (If(v3 < level, 8, 0))
                        Select Case configuration
                            Case 0, 15
                                Continue For
                            Case 1
                                connect(i, j, 0, 3)
                            Case 2
                                connect(i, j, 1, 0)
                            Case 3
                                connect(i, j, 1, 3)
                            Case 4
                                connect(i, j, 2, 1)
                            Case 6
                                connect(i, j, 2, 0)
                            Case 7
                                connect(i, j, 2, 3)
                            Case 8
                                connect(i, j, 3, 2)
                            Case 9
                                connect(i, j, 0, 2)
                            Case 11
                                connect(i, j, 1, 2)
                            Case 12
                                connect(i, j, 3, 1)
                            Case 13
                                connect(i, j, 0, 1)
                            Case 14
                                connect(i, j, 3, 0)
                            Case 5, 10
                                ' A saddle is resolved by the average of the four corners.
                                Dim middleBelow = (v0 + v1 + v2 + v3) * 0.25F < level
                                If configuration = 5 Then
                                    If middleBelow Then
                                        connect(i, j, 0, 1)
                                        connect(i, j, 2, 3)
                                    Else
                                        connect(i, j, 0, 3)
                                        connect(i, j, 2, 1)
                                    End If
                                Else
                                    If middleBelow Then
                                        connect(i, j, 3, 0)
                                        connect(i, j, 1, 2)
                                    Else
                                        connect(i, j, 1, 0)
                                        connect(i, j, 3, 2)
                                    End If
                                End If
                        End Select
                    Next
                Next

                Dim result As New List(Of Vector2())()
                While links.Count > 0
                    Dim start As Integer = links.Keys.First()
                    Dim code = start
                    Dim run As New List(Of Vector2)()
                    Dim closed = False
                    Do
                        run.Add(points(code))
                        Dim nextCode As Integer
                        If Not links.Remove(code, nextCode) Then Exit Do
                        code = nextCode
                        closed = code = start
                    Loop While Not closed
                    ' A chain that runs off the grid, or one with fewer than three points, is not
                    ' a closed loop and is dropped.
                    If closed AndAlso run.Count >= 3 Then result.Add(run.ToArray())
                End While
                Return result
            End Function

            ''' <summary>Cuts the collinear points out of a contour, keeping the shape true within two hundredths of a millimetre: many boundary samples close together make one long line.</summary>
            Private Shared Function Simplify(points As Vector2(), closed As Boolean) As Vector2()
                If points.Length < 4 Then Return points
                Dim keep(points.Length - 1) As Boolean
                Dim pending As New Stack(Of (Start As Integer, [End] As Integer))()
                If closed Then
                    ' A closed loop is cut at its node farthest from the first, so both of its
                    ' halves have length to work with.
                    Dim [from] = 0
                    For index = 1 To points.Length - 1
                        If Vector2.DistanceSquared(points(index), points(0)) > Vector2.DistanceSquared(points([from]), points(0)) Then [from] = index
                    Next
                    keep(0) = True
                    keep([from]) = True
                    pending.Push((0, [from]))
                    pending.Push(([from], points.Length))
                Else
                    keep(0) = True
                    keep(points.Length - 1) = True
                    pending.Push((0, points.Length - 1))
                End If
                While pending.Count > 0
                    Dim range = pending.Pop()
                    Dim base = points(range.Start)
                    Dim direction = points(range.[End] Mod points.Length) - base
                    Dim lengthSquared = MathF.Max(direction.LengthSquared(), 1.0E-12F)
                    Dim worst = -1
                    ' This is 0.02 mm squared, since distances are compared squared.
                    Dim worstDistance = 0.0004F
                    For index = range.Start + 1 To range.[End] - 1
                        Dim along = points(index) - base
                        Dim distance = (along - direction * Math.Clamp(Vector2.Dot(along, direction) / lengthSquared, 0F, 1F)).LengthSquared()
                        If distance > worstDistance Then
                            worstDistance = distance
                            worst = index
                        End If
                    Next
                    If worst >= 0 Then
                        keep(worst) = True
                        pending.Push((range.Start, worst))
                        pending.Push((worst, range.[End]))
                    End If
                End While
                Return Enumerable.Range(0, points.Length).Where(Function(i) keep(i)).Select(Function(i) points(i)).ToArray()
            End Function

            ''' <summary>The measured inset at a point, interpolated between samples: negative inside the part; the full reach off the grid.</summary>
            Private Function InsetAt(point As Vector2) As Single
                Dim scaled = (point - _frame.Origin) / _cell
                Dim i = CInt(MathF.Floor(scaled.X)), j = CInt(MathF.Floor(scaled.Y))
                ' Off the grid, or in its last row or column, the point counts as outside, so no
                ' fill or support reaches there.
                If i < 0 OrElse j < 0 OrElse i >= _nx - 1 OrElse j >= _ny - 1 Then Return _reach
                Dim u = scaled.X - i, v = scaled.Y - j
                Dim s = j * _nx + i
                Return Single.Lerp(Single.Lerp(_inset(s), _inset(s + 1), u), Single.Lerp(_inset(s + _nx), _inset(s + _nx + 1), u), v)
            End Function

            ''' <summary>The layer's block a point lies in; points off the plate count as the nearest edge block.</summary>
            Private Function BlockOf(point As Vector2) As Integer
                Dim scaled = (point - _frame.Origin) / _cell
                ' Points off the plate are clamped to the nearest edge block.
                Return Math.Clamp(CInt(MathF.Floor(scaled.Y)) \ BlockSize, 0, _frame.BlocksY - 1) * _frame.BlocksX + Math.Clamp(CInt(MathF.Floor(scaled.X)) \ BlockSize, 0, _frame.BlocksX - 1)
            End Function

            ''' <summary>The fill of the block a point lies in: 1 for sparse infill, 2 for solid skin, 3 for a bridge over open air; worked out once per block.</summary>
            Private Function SkinAt(point As Vector2) As Byte
                Dim block = BlockOf(point)
                If _skin(block) <> 0 Then Return _skin(block)
                Dim skin As Byte = If(_settings.InfillDensity >= 0.99F, CByte(2), CByte(1))
                If _settings.TopLayers > 0 OrElse _settings.BottomLayers > 0 Then
                    Dim bed = _frame.BlockMiddle(block Mod _frame.BlocksX, block \ _frame.BlocksX)
                    ' Skin depth is measured in nominal layers. For example, 4 top layers at 0.2
                    ' mm is 0.8 mm.
                    Dim top = _settings.TopLayers * _settings.LayerHeight, bottom = _settings.BottomLayers * _settings.LayerHeight
                    ' Blocks deeper inside than the skin depth plus one layer stay sparse without
                    ' probing.
                    If -_frame.Field(bed, _height) <= MathF.Max(top, bottom) + _thickness Then
                        For [step] = 1 To CInt(MathF.Ceiling(MathF.Max(top, bottom) / _thickness))
                            Dim distance = [step] * _thickness
                            ' The 0.001 mm allowance keeps rounding in step × thickness from
                            ' dropping the last step.
                            If (distance <= top + 0.001F AndAlso _frame.Field(bed, _height + distance) > 0) OrElse
                               (distance <= bottom + 0.001F AndAlso _frame.Field(bed, _height - distance) > 0) Then
                                skin = 2
                                Exit For
                            End If
                        Next
                        ' A block becomes a bridge when the layer below is empty at its middle.
                        ' The first layer, whose middle less its thickness is not above 0, never
                        ' bridges.
                        If skin = 2 AndAlso _settings.BottomLayers > 0 AndAlso _height - _thickness > 0 AndAlso _frame.Field(bed, _height - _thickness) > 0 Then skin = 3
                    End If
                End If
                _skin(block) = skin
                Return skin
            End Function

            ''' <summary>Lines at an angle clipped to the area inside the walls where the fill is of the given kind.</summary>
            Private Function Fill(angle As Single, spacing As Single, skin As Byte, kind As ToolPathKind, tool As Integer) As List(Of ToolPath)
                Dim line = _settings.LineWidth
                ' Fill points must lie more than (walls - 0.15) lines inside. For example, with 2
                ' walls of 0.4 mm that is 0.74 mm, past the innermost wall's centre at 0.6 mm.
                ' Without walls the limit is half a line.
                Dim outer = If(_settings.Perimeters > 0, -(_settings.Perimeters - 0.15F) * line, -0.5F * line)
                Return Lines(angle, spacing, kind, tool, Function(point) InsetAt(point) < outer AndAlso SkinAt(point) = skin)
            End Function

            ''' <summary>The support's lines, clipped to the blocks that hold it.</summary>
            Private Function SupportLines(mask As Boolean()) As List(Of ToolPath)
                Return Lines(0, _settings.SupportSpacing, ToolPathKind.Support, _frame.Tools(0), Function(point) mask(BlockOf(point)))
            End Function

            ''' <summary>Parallel lines at an angle and a spacing, clipped to the region a predicate accepts; runs shorter than a line width are dropped.</summary>
            Private Function Lines(angle As Single, spacing As Single, kind As ToolPathKind, tool As Integer, inside As Func(Of Vector2, Boolean)) As List(Of ToolPath)
                Dim result As New List(Of ToolPath)()
                Dim line = _settings.LineWidth
                Dim direction = New Vector2(MathF.Cos(angle), MathF.Sin(angle)), across = New Vector2(-direction.Y, direction.X)
                Dim corners = {Node(0, 0), Node(_nx - 1, 0), Node(0, _ny - 1), Node(_nx - 1, _ny - 1)}
                Dim acrossMin = corners.Min(Function(corner) Vector2.Dot(corner, across)), acrossMax = corners.Max(Function(corner) Vector2.Dot(corner, across))
                Dim alongMin = corners.Min(Function(corner) Vector2.Dot(corner, direction)), alongMax = corners.Max(Function(corner) Vector2.Dot(corner, direction))
                Dim [step] = _cell
                Dim forward = True

                ' Lines fall on whole multiples of the spacing across the bed, so layers with the
                ' same angle repeat the same lines.
                For position = CInt(MathF.Ceiling(acrossMin / spacing)) To CInt(MathF.Floor(acrossMax / spacing))
                    Dim runs As New List(Of ToolPath)()
                    Dim inRun = False
                    Dim runStart As Single = 0
                    ' One step past the end is always outside, which closes any run still open.
                    For index = 0 To CInt(MathF.Ceiling((alongMax - alongMin) / [step])) + 1
                        Dim distance = alongMin + index * [step]
                        Dim isInside = distance <= alongMax AndAlso inside.Invoke(across * (position * spacing) + direction * distance)
                        If isInside AndAlso Not inRun Then
                            inRun = True
                            runStart = distance
                        ElseIf Not isInside AndAlso inRun Then
                            inRun = False
                            ' A run ends at its last inside sample.
                            Dim runEnd = distance - [step]
                            If runEnd - runStart >= line Then
                                runs.Add(New ToolPath({across * (position * spacing) + direction * runStart, across * (position * spacing) + direction * runEnd}, kind, False, tool))
                            End If
                        End If
                    Next
                    If runs.Count = 0 Then
                        Continue For
                    End If
                    ' Every other line runs backwards, so the nozzle zigzags.
                    If Not forward Then
                        runs.Reverse()
                        runs = runs.Select(Function(run) New ToolPath({run.Points(1), run.Points(0)}, run.Kind, False, run.Tool)).ToList()
                    End If
                    ' Only lines that printed something toggle the direction, so the zigzag skips
                    ' empty lines.
                    forward = Not forward
                    result.AddRange(runs)
                Next
                Return result
            End Function

            ''' <summary>Orders closed paths greedily: each next path is the one with a point nearest the start of the last, and it is rotated to begin there.</summary>
            Private Function Ordered(paths As List(Of ToolPath), start As Vector2?) As List(Of ToolPath)
                If paths.Count = 0 Then Return paths
                Dim result As New List(Of ToolPath)(paths.Count)
                Dim here = If(start, paths(0).Points(0))
                Dim pending = paths.ToList()
                While pending.Count > 0
                    Dim bestPath = 0, bestPoint = 0, bestDistance As Single = Single.MaxValue
                    For path = 0 To pending.Count - 1
                        Dim points = pending(path).Points
                        If _settings.Seam = SeamPlacement.Rear Then
                            ' The path begins at its rearmost point, so the seams line up at the back.
                            Dim [from] = 0
                            For index = 1 To points.Length - 1
                                If points(index).Y > points([from]).Y Then [from] = index
                            Next
                            Dim distance = Vector2.DistanceSquared(here, points([from]))
                            If distance < bestDistance Then
                                bestDistance = distance
                                bestPath = path
                                bestPoint = [from]
                            End If
                        Else
                            For index = 0 To points.Length - 1
                                Dim distance = Vector2.DistanceSquared(here, points(index))
                                If distance < bestDistance Then
                                    bestDistance = distance
                                    bestPath = path
                                    bestPoint = index
                                End If
                            Next
                        End If
                    Next
                    Dim chosen = pending(bestPath)
                    pending.RemoveAt(bestPath)
                    ' The path is rotated to begin at the chosen point. Callers pass only closed
                    ' paths, which is why every result is marked closed.
                    Dim begun = chosen.Points.Skip(bestPoint).Concat(chosen.Points.Take(bestPoint)).ToArray()
                    result.Add(New ToolPath(begun, chosen.Kind, True, chosen.Tool))
                    here = begun(0)
                End While
                Return result
            End Function
        End Class

#End Region

    End Class

End Namespace
