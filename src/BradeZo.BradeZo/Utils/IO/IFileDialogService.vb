' Returns file paths picked in open and save dialogs, given a title and filter.
Namespace Utils.IO
    Public Interface IFileDialogService
        Function OpenFilePath(title As String, filter As String) As String
        Function SaveFilePath(title As String, filter As String, defaultFileName As String) As String
    End Interface
End Namespace
