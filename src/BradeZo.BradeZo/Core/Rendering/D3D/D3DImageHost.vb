' Declares a rendering-namespace class that has no members.
Option Strict On
Option Explicit On
Option Infer Off

Namespace Core.Rendering.D3D

    Public Class D3DImageHost

    End Class

End Namespace
