' Three answers to a save-changes prompt: Save, Discard or Cancel.
Namespace Utils.IO
    Public Enum SaveChangesChoice
        Save
        Discard
        Cancel
    End Enum
End Namespace
