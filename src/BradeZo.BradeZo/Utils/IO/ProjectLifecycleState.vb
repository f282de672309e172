' Seven project states, from Untitled through Loading and Saving to Closed.
Namespace Utils.IO
    Public Enum ProjectLifecycleState
        Untitled
        Clean
        Modified
        Recovered
        Loading
        Saving
        Closed
    End Enum
End Namespace
