' Lets the user pick one autosave candidate from a read-only list.
Imports System.Collections.Generic

Namespace Utils.IO
    Public Interface IRecoveryInteractionService
        Function ChooseRecovery(candidates As IReadOnlyList(Of AutosaveCandidate)) As AutosaveCandidate
    End Interface
End Namespace
