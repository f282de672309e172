Imports System.IO
Imports System.Numerics
Imports System.Threading

Imports System.Windows
Imports System.Windows.Media.Media3D
Imports System.Windows.Threading
Imports Microsoft.Win32
Imports BradeZo.BradeZo.Core.Export.Gcode
Imports BradeZo.BradeZo.Core.Export.Model
Imports BradeZo.BradeZo.Core.Export.Slicing
Imports BradeZo.BradeZo.Core.Rendering.Output
Imports BradeZo.BradeZo.Core.SDF
Imports BradeZo.BradeZo.Core.SDF.Evaluation
Imports BradeZo.BradeZo.Core.Scene.SceneGraph
Imports BradeZo.BradeZo.Licensing
Imports BradeZo.BradeZo.Utils.IO
Imports BradeZo.BradeZo.ViewModels
Imports BradeZo.UiInterop

Namespace Views.Editor

    ''' <summary>
    ''' The ImGui-native editor shell's single contract: it implements
    ''' <see cref="IEditorSession"/> and owns every document mutation,
    ''' delegated to the host's existing <see cref="MainViewModelMinimal"/>.
    ''' </summary>
    Partial Public NotInheritable Class ImGuiEditorSession
        Implements IEditorSession, IDisposable

        ' -------------------------------------------------------- slicing ----

        ''' <summary>
        ''' The contract's synchronous slice: run the existing host slice and
        ''' project it to the inert value types the viewport draws. Re-slicing
        ''' drops the retained result first, so a failed slice never leaves
        ''' stale paths active for G-code export.
        ''' </summary>
        Public Function Slice(options As EditorSliceSettings) As EditorSliceResult Implements IEditorSession.Slice
            ' Conversion and the idle check run before the retained slice is cleared, so if either
            ' throws, the previous slice stays exportable.
            Dim settings As SliceSettings = ToSliceSettings(options)
            FinishOwnedEditAndRequireIdle()
            ' Cleared before slicing because SliceForPrinting may throw and must not leave the
            ' earlier slice as the current one.
            _slice = Nothing
            Dim result As SliceResult = _viewModel.SliceForPrinting(settings)
            _slice = result
            ' Kept beside the slice so export always writes with the settings that produced these
            ' paths.
            _sliceSettings = settings
            ' Each path's points are flattened to interleaved X,Y singles, so (1,2),(3,4) becomes
            ' {1,2,3,4}, and the path kind is passed as its integer value. Per-tool filament lengths
            ' are narrowed from Double to Single in tool order.
            Return New EditorSliceResult(
                result.Layers.Select(Function(layer As SliceLayer) _
                    layer.Paths.Select(Function(path As ToolPath) _
                                           New EditorSlicePath(
                                               path.Points.SelectMany(Function(point As Vector2) _
                                                                          New Single() {point.X, point.Y}).ToArray(
                                                                                                                  ),
                                               CInt(path.Kind), path.Closed) With {
                                               .Tool = path.Tool}).ToArray()).ToArray(),
                result.Layers.Select(Function(layer As SliceLayer) layer.Z).ToArray(),
                result.Size, CSng(result.FilamentLength), result.PrintSeconds, result.Warnings.ToArray()) With {
                .FilamentByTool = result.FilamentByTool.Select(Function(length As Double) CSng(length)).ToArray()}
        End Function

        ''' <summary>
        ''' G-code export needs an *actual* slice, so it refuses - rather than
        ''' slicing silently - when the author hasn't sliced. Writes the
        ''' retained slice through <see cref="MainViewModelMinimal.ExportGcode"/>.
        ''' </summary>
        Public Sub ExportGcode() Implements IEditorSession.ExportGcode
            ' The licence check runs before the slice check.
            AppLicense.Current.Require("Exporting G-code")
            ' Captured into locals so the queued export writes this slice even if a later Slice
            ' clears or replaces the fields first.
            Dim result As SliceResult = _slice
            If result Is Nothing Then Throw New InvalidOperationException("Slice the scene before exporting G-code.")
            Dim settings As SliceSettings = _sliceSettings
            Dim app As Application = Application.Current
            ' With no WPF Application, the export runs inline on the calling thread.
            If app Is Nothing Then
                _viewModel.ExportGcode(result, settings)
                Return
            End If
            ' The call returns before the export runs on the UI dispatcher.
            app.Dispatcher.BeginInvoke(New Action(Sub() _viewModel.ExportGcode(result, settings)))
        End Sub

        ''' <summary>
        ''' Opens the host's render-output picker; a cancelled pick leaves
        ''' StatusText untouched.
        ''' </summary>
        Public Sub PickRenderOutput(video As Boolean, chosen As Action(Of String)) _
            Implements IEditorSession.PickRenderOutput
            PickPath(Function() _viewModel.PickRenderPath(video), chosen)
        End Sub

        Public Sub PickRenderEnvironment(chosen As Action(Of String)) Implements IEditorSession.PickRenderEnvironment
            PickPath(Function() _viewModel.PickEnvironmentPath(), chosen)
        End Sub

        Private Sub PickPath(pick As Func(Of String), chosen As Action(Of String))
            ' Checked before queuing so a null callback throws to the caller, not inside the
            ' dispatcher.
            If chosen Is Nothing Then Throw New ArgumentNullException(NameOf(chosen))
            Dim apply As Action = Sub()
                                      Dim path As String = pick()
                                      ' A blank or whitespace path counts as a cancelled pick,
                                      ' and chosen is not called.
                                      If Not String.IsNullOrWhiteSpace(path) Then chosen(path)
                                  End Sub
            Dim app As Application = Application.Current
            If app Is Nothing Then
                apply()
                Return
            End If
            app.Dispatcher.BeginInvoke(New Action(Sub()
                                                      ' A pick queued before Dispose is skipped once the
                                                      ' session is disposed.
                                                      If Not _disposed Then
                                                          Try
                                                              apply()
                                                          Catch ex As Exception
                                                              ' The caller has already returned, so failures from
                                                              ' the picker or callback go to the status line.
                                                              _viewModel.StatusText = "Editor: " & ex.Message
                                                          End Try
                                                      End If
                                                  End Sub))
        End Sub

        ''' <summary>User-action failure 1:1 with the host: a one-line status
        ''' note, shown and nothing more.</summary>
        Public Sub ReportError(message As String) Implements IEditorSession.ReportError
            _viewModel.StatusText = "UI preview: " & message
        End Sub

        Private Sub EnsureOpen()
            If _disposed Then Throw New ObjectDisposedException(NameOf(ImGuiEditorSession))
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' A second Dispose is a no-op.
            If _disposed Then Return
            CancelEdit()
            ' Cancelled before disposal, since a disposed CancellationTokenSource cannot be
            ' cancelled.
            _bakeLifetime.Cancel()
            _bakeLifetime.Dispose()
            _disposed = True
        End Sub

        Private NotInheritable Class PoseState
            Public Roots As IReadOnlyList(Of SceneNode)
            Public Parents As Dictionary(Of SceneNode, SceneNode)
            Public ById As Dictionary(Of Guid, SceneNode)
            Public Moving As Boolean

            Public Sub New()
                ById = New Dictionary(Of Guid, SceneNode)()
            End Sub

            ''' <summary>
            ''' An unknown id gives Nothing rather than throwing.
            ''' </summary>
            Public Function Find(id As Guid) As SceneNode
                Dim found As SceneNode = Nothing
                If Not ById.TryGetValue(id, found) Then
                    Return Nothing
                End If
                Return found
            End Function

            Public Function World(node As SceneNode) As Matrix4x4
                Return AnimationPose.World(node, Parents)
            End Function
        End Class
    End Class
End Namespace
