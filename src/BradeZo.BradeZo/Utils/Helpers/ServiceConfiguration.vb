Imports Microsoft.Extensions.DependencyInjection
Imports Microsoft.Extensions.Logging

Namespace Utils.Helpers
''' <summary>
''' Provides centralized service configuration and dependency injection setup.
''' </summary>
Public Class ServiceConfiguration
    Private Shared _serviceProvider As ServiceProvider

    ''' <summary>
    ''' Gets the application's service provider (creates it on first access)
    ''' </summary>
    Public Shared ReadOnly Property ServiceProvider As ServiceProvider
        Get
            ' Built on first access and reused. After Dispose, the next access builds a fresh
            ' container.
            If _serviceProvider Is Nothing Then
                ConfigureServices()
            End If
            Return _serviceProvider
        End Get
    End Property

    ''' <summary>
    ''' Configures all application services
    ''' </summary>
    Private Shared Sub ConfigureServices()
        Dim services As New ServiceCollection()

        ' Configure logging service
        services.AddLogging(Sub(builder)
                                builder.AddDebug()           ' Debug output in Visual Studio
                                builder.AddConsole()         ' Console output
                                ' Debug and Trace entries are dropped before they reach any
                                ' provider.
                                builder.SetMinimumLevel(LogLevel.Information)
                            End Sub)

        ' Register version information service
        services.AddSingleton(Of LibraryVersions)()

        ' Build service provider
        _serviceProvider = services.BuildServiceProvider()
    End Sub

    ''' <summary>
    ''' Gets a service from the container (throws if not found)
    ''' </summary>
    Public Shared Function GetService(Of T)() As T
        ' Throws InvalidOperationException when T has no registration.
        Return ServiceProvider.GetRequiredService(Of T)()
    End Function

    ''' <summary>
    ''' Gets a service from the container (returns Nothing if not found)
    ''' </summary>
    Public Shared Function GetOptionalService(Of T As Class)() As T
        Return ServiceProvider.GetService(Of T)()
    End Function

    ''' <summary>
    ''' Gets a logger for the specified type with proper categorization
    ''' </summary>
    Public Shared Function GetLogger(Of T)() As ILogger(Of T)
        ' AddLogging supplies ILogger(Of T), whose category is T's full type name.
        Return GetService(Of ILogger(Of T))()
    End Function

    ''' <summary>
    ''' Disposes the service provider (call during application shutdown)
    ''' </summary>
    Public Shared Sub Dispose()
        If _serviceProvider IsNot Nothing Then
            ' Also disposes the singletons and logger providers this container created.
            _serviceProvider.Dispose()
            _serviceProvider = Nothing
        End If
    End Sub
End Class
End Namespace
