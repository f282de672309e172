' Runs the WPF application's lifetime: startup builds a dependency-injection container, logs
' version details, shows the main window with a container-built view model, and then starts a
' licence check in the background. The exit and unhandled-exception handlers reuse the same
' provider for logging, and exit disposes it. Every handler reads the provider with
' null-conditional access, because it stays Nothing if building the container throws. The same
' source also declares a holder for interleaved mesh buffers and a settings class whose Validate
' method range-checks every meshing option before use.
Imports System.IO
Imports System.Windows
Imports Microsoft.Extensions.DependencyInjection
Imports Microsoft.Extensions.Logging
Imports Microsoft.Win32
Imports BradeZo.BradeZo.Licensing
Imports BradeZo.BradeZo.Utils.Helpers
Imports BradeZo.BradeZo.Utils.IO
Imports BradeZo.BradeZo.ViewModels
Imports BradeZo.BradeZo.Views.Editor

Partial Public Class Application
    Inherits System.Windows.Application

    ''' <summary>
    ''' Assigned only in Application_Startup; Nothing until ConfigureServices returns, and still
    ''' Nothing if that call throws.
    ''' </summary>
    Private _serviceProvider As IServiceProvider

    Public ReadOnly Property ServiceProvider As IServiceProvider
        Get
            Return _serviceProvider
        End Get
    End Property

    ''' <summary>
    ''' Handles the application startup event
    ''' </summary>
    Private Sub Application_Startup(sender As Object, e As StartupEventArgs) Handles Me.Startup
        Try
            '' Configure dependency injection
            _serviceProvider = ConfigureServices()

            '' Resolve logger and log startup information
            Dim logger = _serviceProvider.GetService(Of ILogger(Of Application))()
            ' Structured placeholders are filled in order: assembly version, runtime version, then
            ' OS version.
            logger?.LogInformation("BradeZo {Version} starting; runtime {Runtime}; OS {OS}",
                GetType(Application).Assembly.GetName().Version,
                Environment.Version,
                Environment.OSVersion)

            '' Create and show main window with DI-resolved ViewModel
            Dim mainViewModel = _serviceProvider.GetRequiredService(Of MainViewModelMinimal)()
            ' Setting MainWindow before Show lets WPF treat this window as the main one for the
            ' application's lifetime.
            Dim window As New UiPrototypeWindow(mainViewModel, Nothing, True)
            Me.MainWindow = window
            ' The licence check that follows is not awaited, so the window is already usable while
            ' it runs; its continuation fires only when the task faults and only logs a warning.
            window.Show()
            '' Licence check — non-blocking, fires in background.
            AppLicense.Current.StartupCheckAsync().ContinueWith(
                Sub(t) logger?.LogWarning(t.Exception, "Licence check failed"),
                TaskContinuationOptions.OnlyOnFaulted)

        Catch ex As Exception
            ' The provider may be Nothing here if ConfigureServices itself failed, so the logger
            ' lookup is null-safe and the message box still appears.
            Dim logger = _serviceProvider?.GetService(Of ILogger(Of Application))()
            logger?.LogCritical(ex, "Application startup failed")
            ' The user always sees the message even when no logger could be resolved.
            MessageBox.Show($"Failed to start application: {ex.Message}", "BradeZo - Startup Error",
                        MessageBoxButton.OK, MessageBoxImage.Error)
            ' Exit code 1 marks a failed startup to the calling process.
            Shutdown(1)
        End Try
    End Sub

    ''' <summary>
    ''' Handles the application exit event
    ''' </summary>
    Private Sub Application_Exit(sender As Object, e As ExitEventArgs) Handles Me.[Exit]
        Try
            ' Log application shutdown
            Dim logger = _serviceProvider?.GetService(Of ILogger(Of Application))()
            ' Logged before disposal, while the logging providers are still alive.
            logger?.LogInformation("BradeZo application shutting down")

            ' Dispose of any disposable services
            If TypeOf _serviceProvider Is IDisposable Then
                ' Disposing the built provider also disposes the disposable singletons it created,
                ' including the logging providers.
                CType(_serviceProvider, IDisposable).Dispose()
            End If

        Catch ex As Exception
            ' Silent fail during shutdown
        End Try
    End Sub

    ''' <summary>
    ''' Handles unhandled exceptions
    ''' </summary>
    Private Sub Application_DispatcherUnhandledException(sender As Object,
                                                   e As System.Windows.Threading.DispatcherUnhandledExceptionEventArgs) Handles Me.DispatcherUnhandledException
        Try
            ' Log the exception
            Dim logger = _serviceProvider?.GetService(Of ILogger(Of Application))()
            ' Logging comes first so the error is recorded even if showing the dialog later fails.
            logger?.LogError(e.Exception, "Unhandled exception occurred")

            ' Show user-friendly error message
            MessageBox.Show(
            $"An unexpected error occurred: {e.Exception.Message}",
            "BradeZo - Error",
            MessageBoxButton.OK,
            MessageBoxImage.Error)

            ' Mark as handled to prevent application crash
            e.Handled = True

        Catch ex As Exception
            ' If reporting the error throws, the exception is left unhandled so WPF's default
            ' crash behaviour applies instead of silently continuing.
            e.Handled = False
        End Try
    End Sub

    ''' <summary>
    ''' Configures dependency injection container
    ''' </summary>
    Private Function ConfigureServices() As IServiceProvider
        ' Built once per run; the resulting provider is kept in _serviceProvider for the other
        ' handlers.
        Dim services As New ServiceCollection()

        ' Configure logging with file output
        services.AddLogging(Sub(builder)
                                ' Console, debug and file sinks all receive the same filtered
                                ' messages.
                                builder.AddConsole()
                                builder.AddDebug()
                                builder.AddProvider(New FileLoggerProvider(Nothing))
                                ' Debug and Trace entries are dropped; Information and above reach
                                ' every provider.
                                builder.SetMinimumLevel(LogLevel.Information)
                            End Sub)

        ' Register services
        services.AddSingleton(Of IFileDialogService, FileDialogService)()
        ' Singletons share one instance for the whole run and are disposed with the provider.
        services.AddSingleton(Of IDocumentInteractionService, DocumentInteractionService)()
        ' One shared AutosaveStore for the whole application.
        services.AddSingleton(Of AutosaveStore)()

        ' Register ViewModels (SceneViewModel is transient — each window gets its own 3D scene)
        services.AddTransient(Of SceneViewModel)()
        ' Transient: each resolution gets a new instance, so every consumer has its own service.
        services.AddTransient(Of ProjectDocumentService)()
        ' Resolved once during startup; any other resolution would create a separate view model.
        services.AddTransient(Of MainViewModelMinimal)()

        ' The container is fixed after this call; registrations added later would not be seen.
        Return services.BuildServiceProvider()
    End Function

End Class

Namespace Core.Export.MeshGeneration
    ''' <summary>
    ''' Interleaved mesh buffers produced by mesh generation.
    ''' </summary>
    Public NotInheritable Class GeneratedMesh

        ''' <summary>
        ''' The arrays are stored by reference, so later changes by the caller show through these
        ''' properties.
        ''' </summary>
        Public Sub New(vertices As Single(), indices As UInteger())
            Me.Vertices = vertices
            Me.Indices = indices
        End Sub

        ''' <summary>
        ''' Interleaved vertex data, eight values per vertex.
        ''' </summary>
        Public ReadOnly Property Vertices As Single()

        ''' <summary>
        ''' Triangle indices, three per triangle.
        ''' </summary>
        Public ReadOnly Property Indices As UInteger()

        Public ReadOnly Property VertexCount As Integer
            Get
                ' Integer division over eight floats per vertex: 20 values give 2 vertices, and
                ' the 4 extra values are not counted.
                Return Vertices.Length \ 8
            End Get
        End Property

        Public ReadOnly Property TriangleCount As Integer
            Get
                ' Three indices per triangle: 7 indices give 2 triangles, and the leftover index
                ' is ignored.
                Return Indices.Length \ 3
            End Get
        End Property

    End Class

    ''' <summary>
    ''' User-selectable mesh extraction controls.
    ''' </summary>
    Public NotInheritable Class MeshExportSettings
        ''' <summary>
        ''' Defaults all fall inside the ranges that Validate accepts.
        ''' </summary>
        Public Property Method As MeshMethod = MeshMethod.TangentSurfing
        Public Property Resolution As Integer = 64
        ''' <summary>
        ''' Zero passes validation; only negative, NaN or infinite values are rejected.
        ''' </summary>
        Public Property MaxEdge As Single = 0.0F
        Public Property FeatureDetail As Integer = 4
        Public Property AngleToleranceDegrees As Single = 17.0F
        Public Property SeamRelaxation As Integer = 4
        Public Property RemeshThin As Boolean = False
        ''' <summary>
        ''' Per the validation message, 0 selects an automatic chunk count; up to 64 is allowed.
        ''' </summary>
        Public Property Chunks As Integer = 0
        Public Property SeedsPerChunk As Integer = 24
        ''' <summary>
        ''' Per the validation message, 0 selects an automatic thread count; up to 256 is allowed.
        ''' </summary>
        Public Property Threads As Integer = 0
        Public Property MaxHoleEdges As Integer = 64
        Public Property SeedCell As Single = 0.0F

        ''' <summary>
        ''' Checks run in this order and stop at the first bad value, throwing
        ''' ArgumentOutOfRangeException named after that property; valid settings return without
        ''' changing anything.
        ''' </summary>
        Friend Sub Validate()
            ' IsDefined rejects integers cast to MeshMethod that match no declared member.
            If Not [Enum].IsDefined(GetType(MeshMethod), Method) Then
                Throw New ArgumentOutOfRangeException(NameOf(Method),
                                                      "Unknown meshing method.")
            End If

            ' IsFinite rejects NaN and both infinities before the sign test; 0 is allowed.
            If Not Single.IsFinite(SeedCell) OrElse SeedCell < 0.0F Then
                Throw New ArgumentOutOfRangeException(NameOf(SeedCell),
                                                      "Small-part size must be finite and nonnegative.")
            End If

            If Chunks < 0 OrElse Chunks > 64 Then
                Throw New ArgumentOutOfRangeException(NameOf(Chunks),
                                                      "Chunks must be from 0 (automatic) to 64.")
            End If

            If SeedsPerChunk < 0 OrElse SeedsPerChunk > 1024 Then
                Throw New ArgumentOutOfRangeException(NameOf(SeedsPerChunk),
                                                      "Seeds per chunk must be from 0 to 1024.")
            End If

            If Threads < 0 OrElse Threads > 256 Then
                Throw New ArgumentOutOfRangeException(NameOf(Threads),
                                                      "Threads must be from 0 (automatic) to 256.")
            End If

            If MaxHoleEdges < 0 OrElse MaxHoleEdges > 4096 Then
                Throw New ArgumentOutOfRangeException(NameOf(MaxHoleEdges),
                                                      "Hole closing must be from 0 to 4096 edges.")
            End If

            ' Inclusive bounds: 8 and 1024 pass, while the default 64 passes and 4 throws.
            If Resolution < 8 OrElse Resolution > 1024 Then
                Throw New ArgumentOutOfRangeException(NameOf(Resolution),
                                                      "Mesh resolution must be from 8 to 1024.")
            End If

            If Not Single.IsFinite(MaxEdge) OrElse MaxEdge < 0.0F Then
                Throw New ArgumentOutOfRangeException(NameOf(MaxEdge),
                                                      "Mesh edge length must be finite and nonnegative.")
            End If

            If FeatureDetail < 1 OrElse FeatureDetail > 256 Then
                Throw New ArgumentOutOfRangeException(NameOf(FeatureDetail),
                                                      "Feature detail must be from 1 to 256.")
            End If

            ' A NaN value fails IsFinite first, so the range comparisons only see real numbers;
            ' the default of 17 lies inside 1 to 60.
            If Not Single.IsFinite(AngleToleranceDegrees) OrElse
               AngleToleranceDegrees < 1.0F OrElse
               AngleToleranceDegrees > 60.0F Then
                Throw New ArgumentOutOfRangeException(NameOf(AngleToleranceDegrees),
                                                      "Angle tolerance must be from 1 to 60 degrees.")
            End If

            ' Inclusive range of 0 to 8 rounds, so 0 is accepted.
            If SeamRelaxation < 0 OrElse SeamRelaxation > 8 Then
                Throw New ArgumentOutOfRangeException(NameOf(SeamRelaxation),
                                                      "Seam relaxation must be from 0 to 8 rounds.")
            End If
        End Sub

    End Class

End Namespace
