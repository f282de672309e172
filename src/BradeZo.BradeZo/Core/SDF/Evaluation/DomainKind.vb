' Friend enumeration with explicit codes 0 to 2, None being zero.
Namespace Core.SDF.Evaluation
    Friend Enum DomainKind
        None = 0
        Begin = 1
        [End] = 2
    End Enum
End Namespace
