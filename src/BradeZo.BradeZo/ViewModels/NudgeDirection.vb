Namespace ViewModels
    ''' <summary>
    ''' Specifies the direction for nudging selected meshes along an axis.
    ''' </summary>
    Public Enum NudgeDirection
        ''' <summary>Nudge towards negative X.</summary>
        Left
        ''' <summary>Nudge towards positive X.</summary>
        Right
        ''' <summary>Nudge towards positive Y.</summary>
        Up
        ''' <summary>Nudge towards negative Y.</summary>
        Down
        ''' <summary>Nudge towards positive Z.</summary>
        Forward
        ''' <summary>Nudge towards negative Z.</summary>
        Backward
    End Enum
End Namespace
