' Wraps the Microsoft.Win32 open and save dialogs behind IFileDialogService, so callers get either
' the chosen path or Nothing when the user closes the dialog without confirming.
Imports Microsoft.Win32

Namespace Utils.IO

    ''' <summary>Real file dialogs for the running app.</summary>
    Public Class FileDialogService
        Implements IFileDialogService

        ''' <inheritdoc/>
        Public Function OpenFilePath(title As String, filter As String) As String Implements IFileDialogService.OpenFilePath
            ' The open dialog refuses names of files or folders that do not exist, so a returned
            ' path pointed at an existing file when it was chosen.
            Dim d As New OpenFileDialog With {
                    .Title = title,
                    .Filter = filter,
                    .AddExtension = True,
                    .CheckFileExists = True,
                    .CheckPathExists = True
                        }
            ' ShowDialog returns a nullable Boolean; only an explicit True yields the path, while
            ' False or no result gives Nothing.
            Return If(d.ShowDialog() = True, d.FileName, Nothing)
        End Function

        ''' <inheritdoc/>
        Public Function SaveFilePath(title As String, filter As String, defaultFileName As String) As String Implements IFileDialogService.SaveFilePath
            ' OverwritePrompt asks before an existing file is accepted, so a returned path may
            ' name a file the caller will then overwrite.
            Dim d As New SaveFileDialog With {
                            .Title = title,
                            .Filter = filter,
                            .AddExtension = True,
                            .FileName = defaultFileName,
                            .OverwritePrompt = True
                        }
            Return If(d.ShowDialog() = True, d.FileName, Nothing)
        End Function

    End Class

End Namespace
