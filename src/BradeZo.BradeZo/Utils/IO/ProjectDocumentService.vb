' Tracks one scene document's identity, file path, recovery status and lifecycle state, and
' coordinates loading, saving and autosave snapshots around a SceneViewModel. Open, Save, Recover
' and NewDocument each replace or persist the scene and then reset or adjust the identity fields.
' Autosave entries are keyed by a per-session snapshot id: Recover adopts it, and Save,
' NewDocument and DiscardRecovery remove it. State is recomputed on every read from these flags,
' and NotifyState announces it after each transition and whenever the scene reports a revision or
' dirty change. After Dispose, every public method except Dispose throws.
Imports System.ComponentModel

Namespace Utils.IO
    Public NotInheritable Class ProjectDocumentService
        Implements INotifyPropertyChanged, IDisposable

        ''' <summary>
        ''' Never Nothing after construction, because AttachScene rejects Nothing and both
        ''' constructors go through it.
        ''' </summary>
        Private _scene As BradeZo.ViewModels.SceneViewModel
        Private ReadOnly _autosaves As AutosaveStore
        ''' <summary>
        ''' Written into saved files, whereas the snapshot id below only keys this session's entry
        ''' in the autosave store.
        ''' </summary>
        Private _documentId As Guid = Guid.NewGuid()
        Private _snapshotId As Guid = Guid.NewGuid()
        Private _path As String
        Private _recovered As Boolean
        ''' <summary>
        ''' Has a value only while Open or Save runs, and State reports it ahead of every other
        ''' condition except disposal.
        ''' </summary>
        Private _busy As ProjectLifecycleState?
        ''' <summary>
        ''' The revision last written to the autosave store, so an unchanged scene is not captured
        ''' twice.
        ''' </summary>
        Private _lastAutosavedRevision As Guid?
        Private _disposed As Boolean

        Public Sub New()
            MyClass.New(New BradeZo.ViewModels.SceneViewModel(), New AutosaveStore())
        End Sub

        Public Sub New(scene As BradeZo.ViewModels.SceneViewModel, autosaves As AutosaveStore)
            If autosaves Is Nothing Then Throw New ArgumentNullException(NameOf(autosaves))
            _autosaves = autosaves
            ' _scene is still Nothing here, so AttachScene skips handler removal and only
            ' subscribes and assigns a fresh identity.
            AttachScene(scene)
        End Sub

        Public ReadOnly Property Scene As BradeZo.ViewModels.SceneViewModel
            Get
                Return _scene
            End Get
        End Property

        Public ReadOnly Property DocumentId As Guid
            Get
                Return _documentId
            End Get
        End Property

        Public ReadOnly Property CurrentPath As String
            Get
                Return _path
            End Get
        End Property

        Public ReadOnly Property Revision As Guid
            Get
                Return _scene.CurrentRevision
            End Get
        End Property

        Public ReadOnly Property SavedRevision As Guid
            Get
                Return _scene.SavedRevision
            End Get
        End Property

        ''' <summary>
        ''' The checks run in precedence order, so a recovered scene that is also dirty reports
        ''' Recovered, not Modified.
        ''' </summary>
        Public ReadOnly Property State As ProjectLifecycleState
            Get
                If _disposed Then
                    Return ProjectLifecycleState.Closed
                End If
                If _busy.HasValue Then
                    Return _busy.Value
                End If
                If _recovered Then
                    Return ProjectLifecycleState.Recovered
                End If
                If _scene.IsDirty Then
                    Return ProjectLifecycleState.Modified
                End If
                Return If(_path Is Nothing,
                          ProjectLifecycleState.Untitled,
                          ProjectLifecycleState.Clean)
            End Get
        End Property

        Public ReadOnly Property LastError As String

        Public ReadOnly Property CleanupWarning As String

        Public Sub AttachScene(scene As BradeZo.ViewModels.SceneViewModel)
            EnsureOpen()
            If scene Is Nothing Then Throw New ArgumentNullException(NameOf(scene))
            ' Reattaching the same scene returns early, so its identity is not reset and its
            ' handler is not added twice.
            If ReferenceEquals(_scene, scene) Then Return

            If _scene IsNot Nothing Then
                RemoveHandler _scene.PropertyChanged, AddressOf SceneChanged
            End If
            _scene = scene
            ' A different scene starts with new ids and no path, and the previous snapshot id is
            ' dropped without being removed from the store.
            NewIdentity()
            AddHandler _scene.PropertyChanged, AddressOf SceneChanged
            NotifyState()
        End Sub

        ''' <summary>
        ''' Does not touch the scene's dirty flag or the autosave store, so callers remove their own
        ''' snapshot before calling this.
        ''' </summary>
        Private Sub NewIdentity()
            _documentId = Guid.NewGuid()
            _snapshotId = Guid.NewGuid()
            _path = Nothing
            _recovered = False
            _lastAutosavedRevision = Nothing
        End Sub

        Public Sub NewDocument()
            EnsureOpen()
            _scene.Reset()
            ' Must run before NewIdentity, because it removes by the current snapshot id;
            ' reversing the order would leave the old snapshot in the store.
            RemoveOwnRecovery()
            NewIdentity()
            _LastError = Nothing
            NotifyState()
        End Sub

        Public Function Open(path As String) As ScenePersistence.SceneLoadResult
            EnsureOpen()
            ' The Finally block clears this even on failure; exceptions from the load are not
            ' caught here and still propagate.
            _busy = ProjectLifecycleState.Loading
            NotifyState()
            Try
                Dim loaded = ScenePersistence.LoadWithResult(path)
                If Not loaded.Succeeded Then
                    _LastError = loaded.Message
                    ' A failed load returns before the scene is replaced, so the document, path
                    ' and identity stay as they were and only LastError changes.
                    Return loaded
                End If
                Dim fullPath = System.IO.Path.GetFullPath(path)
                _scene.ReplaceScene(loaded.Nodes)
                ' The existing snapshot is kept only when the loaded recovery refers to this
                ' session's own snapshot id.
                If loaded.Recovery Is Nothing OrElse loaded.Recovery.SnapshotId <> _snapshotId Then
                    RemoveOwnRecovery()
                End If
                NewIdentity()
                _documentId = loaded.DocumentId
                ' A document loaded from a recovery has no path and is treated as untitled until
                ' it is saved.
                _path = If(loaded.Recovery Is Nothing, fullPath, Nothing)
                _recovered = loaded.Status = ScenePersistence.SceneLoadStatus.RecoveredBackup OrElse loaded.Recovery IsNot Nothing
                ' Marking the scene dirty makes State and autosave treat recovered or repaired
                ' content as unsaved.
                If _recovered OrElse loaded.Warnings.Count > 0 Then _scene.MarkDirty()
                _LastError = Nothing
                Return loaded
            Finally
                _busy = Nothing
                NotifyState()
            End Try
        End Function

        Public Function Save(path As String) As Boolean
            EnsureOpen()
            If String.IsNullOrWhiteSpace(path) Then Return False
            _busy = ProjectLifecycleState.Saving
            NotifyState()
            Try
                _scene.CommitEdit(Nothing)
                ' On a false return, the path, dirty state and LastError are left unchanged,
                ' whereas a thrown exception is recorded in LastError.
                If Not ScenePersistence.Save(path, _scene.RootNodes, _documentId, Nothing) Then Return False
                _path = System.IO.Path.GetFullPath(path)
                _recovered = False
                _scene.MarkClean()
                _LastError = Nothing
                ' The recovery snapshot is removed only after the file was written successfully.
                RemoveOwnRecovery()
                Return True
            Catch ex As Exception
                _LastError = ex.Message
                Return False
            Finally
                _busy = Nothing
                NotifyState()
            End Try
        End Function

        Public Function CaptureAutosave() As Boolean
            EnsureOpen()
            _LastError = Nothing
            ' Captures are skipped while a load or save is running or an edit is open, and the
            ' error was already cleared above.
            If _busy.HasValue OrElse _scene.IsEditing Then Return False
            ' A clean scene needs no recovery data, and resetting the marker lets the next dirty
            ' revision be captured.
            If Not _scene.IsDirty Then
                RemoveOwnRecovery()
                _lastAutosavedRevision = Nothing
                Return False
            End If
            ' If Revision still equals the last captured value, no write happens and the call
            ' returns False.
            If _lastAutosavedRevision.HasValue AndAlso _lastAutosavedRevision.Value = Revision Then Return False
            Try
                _autosaves.Capture(_snapshotId, _documentId, _path, _scene)
                _lastAutosavedRevision = Revision
                _LastError = Nothing
                Return True
            Catch ex As Exception
                _LastError = "Autosave failed: " & ex.Message
                Return False
            End Try
        End Function

        Public Function FindRecoveryCandidates() As IReadOnlyList(Of AutosaveCandidate)
            EnsureOpen()
            ' Excludes this session's own snapshot, so its own autosave is never offered back to
            ' it.
            Return _autosaves.FindCandidates().Where(Function(candidate) candidate.Metadata.SnapshotId <> _snapshotId).ToList().AsReadOnly()
        End Function

        Public Function Recover(candidate As AutosaveCandidate) As ScenePersistence.SceneLoadResult
            EnsureOpen()
            Dim loaded = _autosaves.Load(candidate)
            If loaded.Succeeded = False Then Return loaded
            _scene.ReplaceScene(loaded.Nodes)
            ' Before adopting another snapshot, this session's current one is removed so it does
            ' not linger.
            If loaded.Recovery.SnapshotId <> _snapshotId Then RemoveOwnRecovery()
            NewIdentity()
            _documentId = loaded.DocumentId
            ' The recovered snapshot becomes this session's own, so the next autosave replaces it
            ' and a save or an accepted close removes it.
            _snapshotId = loaded.Recovery.SnapshotId
            ' NewIdentity cleared the path, so State reports Recovered until a save.
            _recovered = True
            _scene.MarkDirty()
            _LastError = Nothing
            NotifyState()
            Return loaded
        End Function

        Public Sub DiscardRecovery()
            EnsureOpen()
            RemoveOwnRecovery()
        End Sub

        ''' <summary>
        ''' Store failures become CleanupWarning rather than exceptions, so a save or load still
        ''' completes; CleanupWarning is not part of NotifyState's announcements.
        ''' </summary>
        Private Sub RemoveOwnRecovery()
            Try
                _autosaves.Remove(_snapshotId)
                _CleanupWarning = Nothing
            Catch ex As Exception
                _CleanupWarning = "Recovery cleanup failed: " & ex.Message
            End Try
        End Sub

        ''' <summary>
        ''' Only revision and dirty changes affect the state shown here, so other scene properties
        ''' are ignored.
        ''' </summary>
        Private Sub SceneChanged(sender As Object, e As PropertyChangedEventArgs)
            If e.PropertyName = NameOf(BradeZo.ViewModels.SceneViewModel.CurrentRevision) _
               OrElse e.PropertyName = NameOf(BradeZo.ViewModels.SceneViewModel.SavedRevision) _
               OrElse e.PropertyName = NameOf(BradeZo.ViewModels.SceneViewModel.IsDirty) Then
                NotifyState()
            End If
        End Sub

        Private Sub EnsureOpen()
            If _disposed Then Throw New ObjectDisposedException(NameOf(ProjectDocumentService))
        End Sub

        Private Sub NotifyState()
            ' All five names are raised even when unchanged, and listeners re-read the values.
            For Each name In {NameOf(DocumentId), NameOf(CurrentPath), NameOf(Revision), NameOf(SavedRevision), NameOf(State)}
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
            Next
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Return
            ' The autosave snapshot is left in the store; the final notification lets listeners
            ' see State as Closed.
            RemoveHandler _scene.PropertyChanged, AddressOf SceneChanged
            _disposed = True
            NotifyState()
        End Sub

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    End Class
End Namespace
