Namespace ViewModels

    ''' <summary>
    ''' Owns one continuous edit gesture on a scene. Commit and Cancel can take the id the gesture
    ''' was begun with, so a stale handler cannot finish a later gesture; without an id they finish
    ''' the current one.
    ''' </summary>
    Public NotInheritable Class EditGestureSession

        Private _scene As SceneViewModel
        Public ReadOnly Property EditId As Guid

        Public ReadOnly Property IsCurrent As Boolean
            Get
                ' This turns false once the scene ends the edit or starts another.
                Return _scene IsNot Nothing AndAlso _scene.IsEditing AndAlso _scene.CurrentEditId = EditId
            End Get
        End Property

        ''' <summary>Beginning again on the scene already being edited opens nothing new; beginning on another scene first commits the current gesture.</summary>
        Public Function Begin(ByVal scene As SceneViewModel) As Boolean
            If scene Is Nothing Then Throw New ArgumentNullException(NameOf(scene))
            ' Calling Begin again on the same live gesture does nothing and reports success.
            If ReferenceEquals(_scene, scene) AndAlso IsCurrent Then Return True
            If IsCurrent Then Commit()
            ' The session is cleared before BeginEdit, so a refused begin leaves it holding
            ' nothing.
            _scene = Nothing
            _EditId = Guid.Empty
            If Not scene.BeginEdit() Then Return False
            _scene = scene
            ' The id is read from the scene after BeginEdit, because the scene issues it.
            _EditId = scene.CurrentEditId
            Return True
        End Function

        ''' <summary>A mismatched id is a stale event from retired ownership and commits nothing — silence, not a cancel.</summary>
        Public Sub Commit(Optional ByVal expectedId As Guid? = Nothing)
            Finish(canceled:=False, expectedId)
        End Sub

        Public Sub Cancel(Optional ByVal expectedId As Guid? = Nothing)
            Finish(canceled:=True, expectedId)
        End Sub

        Private Sub Finish(ByVal canceled As Boolean, ByVal expectedId As Guid?)
            ' A mismatched id returns before anything is cleared. Without an id, the current
            ' gesture is always finished.
            If expectedId.HasValue AndAlso expectedId.Value <> EditId Then Return
            Dim target As SceneViewModel = _scene
            Dim id As Guid = EditId
            ' Clearing before calling the scene means a throw or a re-entrant call cannot finish
            ' the same gesture twice.
            _scene = Nothing
            _EditId = Guid.Empty
            If target Is Nothing Then Return
            If canceled Then
                target.CancelEdit(id)
            Else
                Try
                    target.CommitEdit(id)
                Catch
                    target.CancelEdit(id)
                    Throw
                End Try
            End If
        End Sub

    End Class

End Namespace
