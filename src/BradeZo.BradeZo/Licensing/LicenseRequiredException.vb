' Signals that an operation requires a license; it is also catchable as InvalidOperationException.
Imports System

Namespace Licensing
Public NotInheritable Class LicenseRequiredException
    Inherits InvalidOperationException

    Public Sub New(message As String)
        MyBase.New(message)
    End Sub
End Class
End Namespace
