' Scene entity pairing an identity, name, visibility and transform with a distance-field shape
' that stays Nothing until assigned.
Imports BradeZo.BradeZo.Core.SDF
Imports BradeZo.BradeZo.Utils.Math

Namespace Core.Scene.Objects
Public Class SceneObject
    ''' <summary>
    ''' Each new instance draws its own Guid.
    ''' </summary>
    Property Id As Guid = Guid.NewGuid
    Property Name As String = "Object"
    Property IsVisible As Boolean = True
    Property Transform As New TransformComponent
    Property Sdf As ISdf

    Public Overrides Function ToString() As String
        Return Name
    End Function
End Class
End Namespace
