' Asks the user to save, discard or cancel, and reports errors, recoveries and migrations.
Namespace Utils.IO
    Public Interface IDocumentInteractionService
        Function ConfirmSaveChanges(documentName As String) As SaveChangesChoice
        Sub ReportError(message As String)
        Sub NotifyRecovery(message As String)
        Sub NotifyMigration(message As String)
    End Interface
End Namespace
