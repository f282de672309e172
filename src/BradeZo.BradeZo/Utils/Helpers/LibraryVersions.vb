Imports System.Text

Namespace Utils.Helpers
''' <summary>
''' Provides version information for external libraries used in BradeZo
''' </summary>
Public Class LibraryVersions
    ' External library versions
    Public Const SdfKit As String = "0.4.26"
    Public Const MaterialDesignThemes As String = "4.9.0"
    Public Const AvalonDock As String = "4.72.1"
    Public Const DependencyInjection As String = "8.0.0"
    Public Const Logging As String = "8.0.0"
    Public Const LoggingConsole As String = "8.0.0"
    Public Const LoggingDebug As String = "8.0.0"

    ''' <summary>
    ''' Gets all external library versions as a dictionary
    ''' </summary>
    Public Shared Function GetAllVersions() As Dictionary(Of String, String)
        ' A new dictionary on each call, so callers may change it without affecting others. A
        ' constant appears in the dictionary and summary only when it is added here as well.
        Return New Dictionary(Of String, String) From {
            {"SdfKit", SdfKit},
            {"MaterialDesignThemes", MaterialDesignThemes},
            {"AvalonDock", AvalonDock},
            {"DependencyInjection", DependencyInjection},
            {"Logging", Logging},
            {"LoggingConsole", LoggingConsole},
            {"LoggingDebug", LoggingDebug}
        }
    End Function

    ''' <summary>
    ''' Gets a formatted string with all library versions
    ''' </summary>
    Public Shared Function GetVersionSummary() As String
        Dim versions = GetAllVersions()
        Dim builder As New StringBuilder()

        builder.AppendLine("BradeZo - External Library Versions:")

        For Each kvp In versions
            builder.AppendLine($"  {kvp.Key}: {kvp.Value}")
        Next

        ' AppendLine uses Environment.NewLine, so the summary ends with a trailing newline.
        Return builder.ToString()
    End Function
End Class
End Namespace
