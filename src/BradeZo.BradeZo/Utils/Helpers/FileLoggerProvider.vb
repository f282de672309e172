' Writes Microsoft.Extensions.Logging entries into one text file per UTC day. The provider gives
' each category its own FileLogger, and every logger passes its formatted message back to the
' provider's Write. Write runs all writers through one lock, so concurrent entries don't
' interleave inside a file. After Dispose, any further entries are dropped without being written.
Imports System.Collections.Concurrent
Imports System.Text
Imports Microsoft.Extensions.Logging

Namespace Utils.Helpers

    ''' <summary>
    ''' Appends application diagnostics to one durable UTF-8 file per UTC day.
    ''' </summary>
    Public NotInheritable Class FileLoggerProvider
        Implements ILoggerProvider

        Private ReadOnly _directory As String
        Private ReadOnly _gate As New Object()
        Private _disposed As Boolean

        ''' <summary>
        ''' When no directory is given, logs go to BradeZo\logs under the per-user local application
        ''' data folder. The folder is created on each write, not here.
        ''' </summary>
        Public Sub New(Optional directory As String = Nothing)
            _directory = If(directory, System.IO.Path.Combine(
                                 Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
                                 "BradeZo",
                                 "logs"))
        End Sub

        Public Function CreateLogger(categoryName As String) As ILogger Implements ILoggerProvider.CreateLogger
            Return New FileLogger(Me, categoryName)
        End Function

        Private Sub Write(category As String,
                          level As LogLevel,
                          message As String,
                          exception As Exception)
            ' The lock covers the disposed check, the directory creation and the append. A Dispose
            ' that races a write therefore either comes first, and the entry is dropped, or waits
            ' until the append finishes.
            SyncLock _gate
                If _disposed Then Return

                Try
                    System.IO.Directory.CreateDirectory(_directory)
                    ' One timestamp feeds both the entry text and the file name. An entry written
                    ' just after UTC midnight therefore goes into the new day's file with a
                    ' matching date.
                    Dim timestamp = DateTimeOffset.UtcNow
                    ' The "O" format is the round-trip ISO 8601 form with offset, which is +00:00
                    ' because the value is UTC.
                    Dim line = $"{timestamp:O} [{level}] {category}: {message}{Environment.NewLine}"
                    If exception IsNot Nothing Then
                        line &= exception.ToString() & Environment.NewLine
                    End If
                    ' Only IOException and UnauthorizedAccessException are caught below. Any other
                    ' exception type propagates to the code that logged.
                    System.IO.File.AppendAllText(
                        System.IO.Path.Combine(_directory, $"bradezo-{timestamp:yyyy-MM-dd}.log"),
                        line,
                        Encoding.UTF8)
                Catch ex As System.IO.IOException
                    ' Logging must never make an application failure worse.
                Catch ex As UnauthorizedAccessException
                End Try
            End SyncLock
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            SyncLock _gate
                _disposed = True
            End SyncLock
        End Sub

        Private NotInheritable Class FileLogger
            Implements ILogger

            Private ReadOnly _provider As FileLoggerProvider
            Private ReadOnly _category As String

            Public Sub New(provider As FileLoggerProvider,
                           category As String)
                _provider = provider
                _category = category
            End Sub

            Public Function BeginScope(Of TState)(state As TState) As IDisposable Implements ILogger.BeginScope
                Return Nothing
            End Function

            Public Function IsEnabled(logLevel As LogLevel) As Boolean Implements ILogger.IsEnabled
                ' Every level except None counts as enabled, so no minimum level is applied inside
                ' this logger.
                Return logLevel <> LogLevel.None
            End Function

            Public Sub Log(Of TState)(logLevel As LogLevel,
                                      eventId As EventId,
                                      state As TState,
                                      exception As Exception,
                                      formatter As Func(Of TState, Exception, String)) Implements ILogger.Log
                If Not IsEnabled(logLevel) Then Return
                ' The formatter runs on the caller's thread before the provider's lock is taken,
                ' so slow formatting does not hold up other writers.
                _provider.Write(_category, logLevel, formatter(state, exception), exception)
            End Sub
        End Class
    End Class
End Namespace
