' Manages crash-recovery snapshots as .pmesh files, each named by a snapshot GUID, in a per-user
' recovery folder. Capture writes one snapshot plus recovery metadata through ScenePersistence,
' and Remove deletes a snapshot together with its .bak companion. FindCandidates scans the folder
' for snapshots whose stored SnapshotId matches their file name. Load reopens a candidate after
' checking that its path and identities still agree. The same snapshotId always maps to the same
' path, so a new Capture replaces the earlier file for that id.
Namespace Utils.IO
''' <summary>A recovery snapshot whose embedded identity matches its opaque file name.</summary>
Public NotInheritable Class AutosaveCandidate
    Public ReadOnly Property Path As String
    Public ReadOnly Property DocumentId As Guid
    Public ReadOnly Property Metadata As ScenePersistence.RecoveryMetadata

    Public ReadOnly Property DisplayName As String
        Get
            ' Shows the capture time in the local short general format, followed by the source
            ' path, or "Untitled" when the path is blank.
            Return $"{Metadata.CapturedUtc.ToLocalTime():g} — {If(String.IsNullOrWhiteSpace(Metadata.SourcePath), "Untitled", Metadata.SourcePath)}"
        End Get
    End Property

    Friend Sub New(filePath As String, result As ScenePersistence.SceneLoadResult)
        Me.Path = filePath
        Me.DocumentId = result.DocumentId
        Me.Metadata = result.Recovery
    End Sub
End Class

''' <summary>
''' Owns the private recovery directory and deliberately exposes no automatic version purge.
''' </summary>
Public NotInheritable Class AutosaveStore
    Public ReadOnly Property DirectoryPath As String

    Public Sub New()
        Me.New(System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "BradeZo", "recovery"))
    End Sub

    Public Sub New(directoryPath As String)
        ' GetFullPath normalises the folder, so paths built by SnapshotPath compare equal to the
        ' candidate paths found by enumeration, as Load requires.
        Me.DirectoryPath = System.IO.Path.GetFullPath(directoryPath)
    End Sub

    Public Function SnapshotPath(snapshotId As Guid) As String
        If snapshotId = Guid.Empty Then Throw New ArgumentException("A snapshot identity is required.", NameOf(snapshotId))
        ' The "N" format gives 32 hex digits with no hyphens. FindCandidates parses the file name
        ' back with the same format.
        Return System.IO.Path.Combine(DirectoryPath, snapshotId.ToString("N") & ".pmesh")
    End Function

    ''' <summary>Replaces one dirty document snapshot.</summary>
    Public Sub Capture(snapshotId As Guid, documentId As Guid, sourcePath As String, scene As ViewModels.SceneViewModel)
        Dim metadata As New ScenePersistence.RecoveryMetadata With {
            .SnapshotId = snapshotId,
            .Revision = scene.CurrentRevision,
            .SavedRevision = scene.SavedRevision,
            .SourcePath = sourcePath,
            .CapturedUtc = DateTimeOffset.UtcNow
        }

        ' ScenePersistence.Save reports failure by returning False. Turning that into an
        ' IOException makes a failed capture visible to the caller.
        If Not ScenePersistence.Save(SnapshotPath(snapshotId), scene.RootNodes, documentId, metadata) Then
            Throw New System.IO.IOException("The recovery snapshot could not be saved.")
        End If
    End Sub

    Public Sub Remove(snapshotId As Guid)
        Dim path = SnapshotPath(snapshotId)
        ' File.Delete does nothing for a missing file, so a snapshot without a .bak is removed
        ' without error, but it throws for a missing folder: before the first autosave there is
        ' nothing to remove.
        If Not System.IO.Directory.Exists(DirectoryPath) Then Return
        System.IO.File.Delete(path)
        System.IO.File.Delete(path & ".bak")
    End Sub

    ''' <summary>Bounds recovery inspection to the most recent 100 distinct opaque documents.</summary>
    Public Function FindCandidates() As IReadOnlyList(Of AutosaveCandidate)
        If Not System.IO.Directory.Exists(DirectoryPath) Then Return Array.Empty(Of AutosaveCandidate)()

        Dim result As New List(Of AutosaveCandidate)()
        ' The pattern matches both .pmesh and .pmesh.bak files, and each .bak path is mapped to
        ' its base path. For example, X.pmesh.bak becomes X.pmesh, so Distinct merges the pair
        ' into one entry. Ordering uses the later write time of the two files, since a missing
        ' file reports a very early default time. Take(100) then keeps only the most recently
        ' touched 100 before any file is loaded.
        For Each path In System.IO.Directory.EnumerateFiles(DirectoryPath, "*.pmesh*").
                Where(Function(p) p.EndsWith(".pmesh", StringComparison.OrdinalIgnoreCase) OrElse p.EndsWith(".pmesh.bak", StringComparison.OrdinalIgnoreCase)).
                Select(Function(p) If(p.EndsWith(".bak", StringComparison.OrdinalIgnoreCase), p.Substring(0, p.Length - 4), p)).
                Distinct(StringComparer.OrdinalIgnoreCase).
                OrderByDescending(Function(p) System.Math.Max(System.IO.File.GetLastWriteTimeUtc(p).Ticks, System.IO.File.GetLastWriteTimeUtc(p & ".bak").Ticks)).
                Take(100)

            Dim snapshotId As Guid
            ' File names that are not a bare N-format GUID are skipped without being loaded.
            If Guid.TryParseExact(System.IO.Path.GetFileNameWithoutExtension(path), "N", snapshotId) Then
                Dim loaded = ScenePersistence.LoadWithResult(path)
                ' Requiring the embedded SnapshotId to equal the GUID in the file name rejects a
                ' snapshot copied or renamed from another id.
                If loaded.Succeeded AndAlso loaded.Recovery IsNot Nothing AndAlso loaded.Recovery.SnapshotId = snapshotId Then
                    result.Add(New AutosaveCandidate(path, loaded))
                End If
            End If
        Next

        ' The final order is by the capture time stored in the metadata. File times only decided
        ' which 100 files were inspected.
        Return result.OrderByDescending(Function(candidate) candidate.Metadata.CapturedUtc).ToList().AsReadOnly()
    End Function

    Public Function Load(candidate As AutosaveCandidate) As ScenePersistence.SceneLoadResult
        If candidate Is Nothing Then Throw New ArgumentNullException(NameOf(candidate))
        ' Rebuilding the path from the metadata's SnapshotId and comparing it with candidate.Path
        ' ties the candidate to this store's folder.
        Dim path = SnapshotPath(candidate.Metadata.SnapshotId)
        If Not String.Equals(path, candidate.Path, StringComparison.OrdinalIgnoreCase) Then
            Throw New System.IO.InvalidDataException("Recovery path is outside its store.")
        End If

        Dim result = ScenePersistence.LoadWithResult(path)
        ' The identities are checked again after reloading, because the file may have been
        ' replaced since FindCandidates ran. A failed load skips this check and is returned
        ' unchanged, so the caller can inspect it.
        If result.Succeeded AndAlso (result.Recovery Is Nothing OrElse result.DocumentId <> candidate.DocumentId OrElse result.Recovery.SnapshotId <> candidate.Metadata.SnapshotId) Then
            Throw New System.IO.InvalidDataException("The recovery snapshot identity has changed.")
        End If
        Return result
    End Function
End Class
End Namespace
