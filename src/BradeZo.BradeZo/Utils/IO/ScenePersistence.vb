' Saves a scene-node tree as a versioned JSON project and loads it back, with a single .bak backup
' and strict validation on both paths. Save snapshots the live roots, checks them for nulls,
' cycles and size, and converts each node to a SceneNodeDto. It then runs the same DTO validation
' a load uses and writes through a temporary file that is swapped into place. Loading goes through
' ReadCandidate, which parses the file, checks the version and structure, migrates pre-3 data in
' memory and rebuilds SceneNode objects; LoadWithResult falls back to the .bak file when the
' primary cannot be read. The DTO classes define the serialized shape, and several of them turn
' themselves back into validated domain values, which ValidateNode calls only to surface their
' errors.
Imports System.IO
Imports System.Text
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports BradeZo.BradeZo.Core.Scene.SceneGraph
Imports BradeZo.BradeZo.Utils.Math

Namespace Utils.IO

    Public Module ScenePersistence

        ''' <summary>The current on-disk format version.</summary>
        Public Const CurrentVersion As Integer = 8

        ''' <summary>Maximum accepted project size (64 MiB).</summary>
        Public Const MaximumFileBytes As Long = 67108864

        ''' <summary>
        ''' A running total over all roots together, not per root, enforced by both the live-graph
        ''' check and the DTO check; the 100001st node visited throws.
        ''' </summary>
        Private Const MaximumNodeCount As Integer = 100000
        ''' <summary>
        ''' Roots sit at depth 0, so a chain may have 33 levels before depth exceeds this limit. The
        ''' same value also caps the onion layer count and the clamp applied to SkinDepth on load.
        ''' </summary>
        Private Const MaximumTreeDepth As Integer = 32

        ''' <summary>
        ''' Result of a load that distinguishes a missing file, a corrupted
        ''' file, an unsupported version and a backup recovered after a
        ''' read failure.
        ''' </summary>
        Public Enum SceneLoadStatus
            Success
            ''' <summary>
            ''' Nodes, warnings and identity come from the .bak file, and SourcePath names that
            ''' backup rather than the requested path.
            ''' </summary>
            RecoveredBackup
            MissingFile
            ''' <summary>
            ''' Covers parse, structure, validation and general IO failures; this status, like
            ''' MissingFile, makes LoadWithResult try the backup.
            ''' </summary>
            InvalidFile
            ''' <summary>
            ''' Returned without a backup attempt, so a file in a newer format is never replaced by
            ''' an older backup on load.
            ''' </summary>
            UnsupportedVersion
            ''' <summary>
            ''' Also returned without a backup attempt.
            ''' </summary>
            AccessDenied
        End Enum

        ''' <summary>
        ''' Immutable outcome of reading one project file. Failures built through Failure carry
        ''' Nothing for Nodes, no warnings, Guid.Empty and no recovery data.
        ''' </summary>
        Public NotInheritable Class SceneLoadResult
            Public ReadOnly Property Status As SceneLoadStatus
            ''' <summary>
            ''' Nothing unless Succeeded is true.
            ''' </summary>
            Public ReadOnly Property Nodes As List(Of SceneNode)
            Public ReadOnly Property Message As String
            Public ReadOnly Property SourcePath As String
            ''' <summary>
            ''' Never Nothing. After a migration the first entry summarises the version change and
            ''' the per-node migration notes follow it.
            ''' </summary>
            Public ReadOnly Property Warnings As IReadOnlyList(Of String)
            ''' <summary>The persistent document identity; Empty for legacy files.</summary>
            Public ReadOnly Property DocumentId As Guid
            ''' <summary>Present when this file is a valid autosave candidate.</summary>
            Public ReadOnly Property Recovery As RecoveryMetadata
            ''' <summary>
            ''' True exactly for the two statuses that carry nodes.
            ''' </summary>
            Public ReadOnly Property Succeeded As Boolean
                Get
                    Return Status = SceneLoadStatus.Success OrElse Status = SceneLoadStatus.RecoveredBackup
                End Get
            End Property

            ''' <summary>
            ''' The Optional Guid default of Nothing becomes Guid.Empty, which is what failure
            ''' results carry.
            ''' </summary>
            Friend Sub New(status As SceneLoadStatus, nodes As List(Of SceneNode), message As String, sourcePath As String, Optional warnings As IReadOnlyList(Of String) = Nothing, Optional documentId As Guid = Nothing, Optional recovery As RecoveryMetadata = Nothing)
                Me.Status = status
                Me.Nodes = nodes
                Me.Message = message
                Me.SourcePath = sourcePath
                ' Lets callers iterate Warnings without a null check.
                Me.Warnings = If(warnings, Array.Empty(Of String)())
                Me.DocumentId = documentId
                Me.Recovery = recovery
            End Sub
        End Class

        ''' <summary>Saves the scene graph to a JSON file.</summary>
        Public Function Save(filePath As String, roots As IEnumerable(Of SceneNode), Optional documentId As Guid? = Nothing, Optional recovery As RecoveryMetadata = Nothing) As Boolean
            ' A blank path is the only failure reported as False. Validation, size and filesystem
            ' errors all throw.
            If String.IsNullOrWhiteSpace(filePath) Then Return False
            ' An explicitly empty identity is rejected, while an omitted one gets a fresh Guid
            ' when the SceneFile is built. Each save without an ID therefore creates a new
            ' identity.
            If documentId.HasValue AndAlso documentId.Value = Guid.Empty Then
                Throw New ArgumentException("A document identity cannot be empty.", NameOf(documentId))
            End If
            ' Enumerates the caller's sequence exactly once, so validation and conversion both
            ' work on the same list.
            Dim snapshot As List(Of SceneNode) = If(roots Is Nothing, New List(Of SceneNode)(), roots.ToList())
            ' Must run before ToDto, which recurses through Children with no depth or cycle guard;
            ' a cyclic graph would otherwise recurse without end.
            ValidateLiveGraph(snapshot)
            Dim scene As New SceneFile With {
                .Version = CurrentVersion,
                .DocumentId = If(documentId.HasValue, documentId.Value, Guid.NewGuid()),
                .Recovery = recovery,
                .Roots = snapshot.Where(Function(r) r IsNot Nothing).Select(Function(r) ToDto(r)).ToList()
            }
            ' Applies the same rules a load enforces, so Save throws instead of writing a project
            ' it could not reopen. For example, a node with a zero scale component fails here.
            ValidateScene(scene)

            Dim json As String = JsonConvert.SerializeObject(scene, Formatting.Indented)
            ' UTF-8 without a byte order mark. ReadCandidate accepts files with or without one.
            Dim bytes = New UTF8Encoding(encoderShouldEmitUTF8Identifier:=False).GetBytes(json)
            ' Checked on the exact bytes that will be written, matching the stream-length check on
            ' load.
            If bytes.Length > MaximumFileBytes Then Throw New InvalidDataException("Project exceeds the 64 MiB file limit.")

            ' Resolving to a full path first gives a definite directory for the temporary file and
            ' the backup name.
            Dim fullPath As String = Path.GetFullPath(filePath)
            Dim folder As String = Path.GetDirectoryName(fullPath)
            Directory.CreateDirectory(folder)
            ' The temporary file sits in the target's own folder, so the replace or move stays on
            ' the same volume. For "scene.json" the name is ".scene.json." plus 32 hex digits plus
            ' ".tmp".
            Dim temporary As String = Path.Combine(folder, "." & Path.GetFileName(fullPath) & "." & Guid.NewGuid().ToString("N") & ".tmp")
            ' The Finally block removes the temporary file when any step fails. After a successful
            ' Replace or Move it no longer exists, so nothing is deleted.
            Try
                ' A failed primary write leaves intact the single backup from the last successful save.
                Using stream As New FileStream(temporary, FileMode.CreateNew, FileAccess.Write, FileShare.None, 4096, FileOptions.WriteThrough)
                    stream.Write(bytes, 0, bytes.Length)
                    stream.Flush(True)
                End Using
                If File.Exists(fullPath) Then
                    Dim backupPath As String = fullPath & ".bak"
                    ' Both candidates are fully parsed and validated, so the backup decision
                    ' depends on real readability and not just on whether the files exist.
                    Dim currentSnapshot = ReadCandidate(fullPath)
                    Dim existingBackup = ReadCandidate(backupPath)
                    ' If the live file has become corrupted and its backup is valid,
                    ' preserve that backup; otherwise keep replacing the last good backup.
                    Dim targetBackup As String = If(currentSnapshot.Status = SceneLoadStatus.InvalidFile AndAlso existingBackup.Succeeded, Nothing, backupPath)
                    ReplaceProjectFile(temporary, fullPath, targetBackup)
                Else
                    ' With no existing target there is nothing to back up; File.Move throws if a
                    ' file appears at the destination in the meantime.
                    File.Move(temporary, fullPath)
                End If
                Return True
            Finally
                If File.Exists(temporary) Then File.Delete(temporary)
            End Try
        End Function

        ''' <summary>
        ''' Swaps the new file into place with an optional backup. Only a specific access-denied
        ''' failure is retried, and only when ignoring metadata errors cannot change who may access
        ''' the file.
        ''' </summary>
        Private Sub ReplaceProjectFile(temporary As String, target As String, backup As String)
            Try
                File.Replace(temporary, target, backup)
            Catch ex As UnauthorizedAccessException When ex.HResult = &H80070005
                ' A read-only target keeps its original exception.
                If (File.GetAttributes(target) And FileAttributes.ReadOnly) <> 0 Then Throw
                ' Access, owner and group sections are compared in SDDL text form, taken from the
                ' target and then from the temporary file.
                Dim targetSecurity = New FileInfo(target).GetAccessControl(Security.AccessControl.AccessControlSections.Access Or Security.AccessControl.AccessControlSections.Owner Or Security.AccessControl.AccessControlSections.Group).GetSecurityDescriptorSddlForm(Security.AccessControl.AccessControlSections.Access Or Security.AccessControl.AccessControlSections.Owner Or Security.AccessControl.AccessControlSections.Group)
                Dim tempSecurity = New FileInfo(temporary).GetAccessControl(Security.AccessControl.AccessControlSections.Access Or Security.AccessControl.AccessControlSections.Owner Or Security.AccessControl.AccessControlSections.Group).GetSecurityDescriptorSddlForm(Security.AccessControl.AccessControlSections.Access Or Security.AccessControl.AccessControlSections.Owner Or Security.AccessControl.AccessControlSections.Group)
                ' Any difference rethrows the original exception, so the retry only runs when the
                ' new file already carries the same security descriptor.
                If Not String.Equals(targetSecurity, tempSecurity, StringComparison.Ordinal) Then Throw
                File.Replace(temporary, target, backup, ignoreMetadataErrors:=True)
            End Try
        End Sub

        ''' <summary>Loads the scene graph from a JSON file.</summary>
        Public Function Load(filePath As String) As List(Of SceneNode)
            ' Throwing wrapper over LoadWithResult. A recovered backup counts as success, so
            ' callers of this overload cannot tell that the backup was used.
            Dim result = LoadWithResult(filePath)
            If Not result.Succeeded Then Throw New InvalidDataException(result.Message)
            Return result.Nodes
        End Function

        ''' <summary>Loads a project and, when meaningful data is unreadable, deterministically recovers its backup.</summary>
        Public Function LoadWithResult(filePath As String) As SceneLoadResult
            ' A blank path is reported as MissingFile instead of being passed to the filesystem.
            If String.IsNullOrWhiteSpace(filePath) Then Return Failure(SceneLoadStatus.MissingFile, "No project path was supplied.", filePath)
            Dim primary = ReadCandidate(filePath)
            If primary.Succeeded Then Return primary
            ' Only MissingFile and InvalidFile continue to the backup.
            If primary.Status = SceneLoadStatus.UnsupportedVersion OrElse primary.Status = SceneLoadStatus.AccessDenied Then Return primary

            ' The backup sits next to the primary with ".bak" appended, which is the same name
            ' Save writes.
            Dim backup = ReadCandidate(filePath & ".bak")
            If backup.Succeeded Then
                ' Rewraps the backup result, keeping its warnings, document identity and recovery
                ' metadata, with a status and message that say recovery happened.
                Return New SceneLoadResult(SceneLoadStatus.RecoveredBackup, backup.Nodes, "The primary project could not be read. Recovered the last backup.", backup.SourcePath, backup.Warnings, backup.DocumentId, backup.Recovery)
            End If
            ' Keeps the primary's status and joins both reasons, for example "Project file does
            ' not exist. Backup unavailable: Project file does not exist."
            Return Failure(primary.Status, primary.Message & " Backup unavailable: " & backup.Message, filePath)
        End Function

        ''' <summary>
        ''' Reads and validates one file with no fallback. Expected IO, format and validation
        ''' exceptions become statuses; any other exception type propagates to the caller.
        ''' </summary>
        Private Function ReadCandidate(filePath As String) As SceneLoadResult
            Try
                ' FileShare.Read lets other readers open the file during the load while blocking
                ' writers.
                Using stream As New FileStream(filePath, FileMode.Open, FileAccess.Read, FileShare.Read)
                    ' Rejects oversized files before any parsing; the exception maps to
                    ' InvalidFile.
                    If stream.Length > MaximumFileBytes Then Throw New InvalidDataException("Project exceeds the 64 MiB file limit.")
                    ' UTF-8 is the default, but a byte order mark selects its own encoding.
                    Using textReader As New StreamReader(stream, Encoding.UTF8, detectEncodingFromByteOrderMarks:=True)
                        Using reader As New JsonTextReader(textReader)
                            ' Bounds JSON nesting during parsing. Exceeding it raises a JSON
                            ' reader error, which maps to InvalidFile before any tree-depth check
                            ' runs.
                            reader.MaxDepth = 128
                            ' Keeps date-like strings as plain strings in the token tree, so
                            ' CapturedUtc is converted only when the typed object is built.
                            reader.DateParseHandling = DateParseHandling.None
                            Dim root As JObject = JObject.Load(reader)
                            ' JObject.Load returns after the first complete JSON value.
                            ' Ensure a corrupted or concatenated project is not accepted
                            ' merely because its prefix deserializes successfully.
                            If reader.Read() Then Throw New InvalidDataException("Unexpected content after project data.")
                            ' Property names are matched case-insensitively, so "version" and
                            ' "Roots" are both found.
                            Dim versionToken As JToken = root.GetValue("Version", StringComparison.OrdinalIgnoreCase)
                            Dim rootsToken As JToken = root.GetValue("Roots", StringComparison.OrdinalIgnoreCase)
                            ' The version must be a JSON integer token; a string "8" or a float
                            ' 8.0 is rejected as invalid.
                            If versionToken Is Nothing OrElse versionToken.Type <> JTokenType.Integer Then Throw New InvalidDataException("Project version is missing or invalid.")
                            ' An integer too large for Integer raises OverflowException, which
                            ' maps to InvalidFile.
                            Dim version As Integer = versionToken.Value(Of Integer)()
                            ' Checked before the roots shape, so a newer file is reported as
                            ' UnsupportedVersion even when the rest of its structure differs.
                            ' Version 9 gives "Unsupported project version 9; supported versions
                            ' are 1-8."
                            If version < 1 OrElse version > CurrentVersion Then Return Failure(SceneLoadStatus.UnsupportedVersion, String.Format("Unsupported project version {0}; supported versions are 1-{1}.", version, CurrentVersion), filePath)
                            If rootsToken Is Nothing OrElse rootsToken.Type <> JTokenType.Array Then Throw New InvalidDataException("Project roots must be an array.")

                            ' Type mismatches in the JSON raise Json.NET exceptions, which are
                            ' mapped to InvalidFile.
                            Dim scene As SceneFile = root.ToObject(Of SceneFile)()
                            ' Runs before migration; version-3 rules such as the required Kind are
                            ' skipped for older files, which gain those fields only in
                            ' MigrateNodeKind.
                            ValidateScene(scene)
                            Dim warnings As New List(Of String)()
                            ' Migration rewrites the DTOs in place, so FromDto sees Kind and
                            ' CsgOperation set on every node.
                            If scene.Version < 3 Then
                                For Each dto In scene.Roots
                                    MigrateNodeKind(dto, warnings)
                                Next
                                ' Inserted at index 0 so the summary comes before the per-node
                                ' messages added during recursion.
                                warnings.Insert(0, String.Format("Project version {0} was migrated in memory. Saving writes version {1} and preserves the original as backup.", scene.Version, CurrentVersion))
                            End If
                            ' One set is shared by all roots, so node IDs end up unique across the
                            ' whole document.
                            Dim usedNodeIds As New HashSet(Of Guid)()
                            Dim nodes As List(Of SceneNode) = scene.Roots.Select(Function(dto) FromDto(dto, usedNodeIds)).ToList()
                            ' A file without a stored identity gets a new Guid on every load, so
                            ' it keeps no stable identity until it is saved with one.
                            Return New SceneLoadResult(SceneLoadStatus.Success, nodes, "Project loaded.", filePath, warnings.AsReadOnly(), If(scene.DocumentId = Guid.Empty, Guid.NewGuid(), scene.DocumentId), scene.Recovery)
                        End Using
                    End Using
                End Using
            Catch ex As FileNotFoundException
                ' These two handlers come before the general filter because both exception types
                ' derive from IOException.
                Return Failure(SceneLoadStatus.MissingFile, "Project file does not exist.", filePath)
            Catch ex As DirectoryNotFoundException
                Return Failure(SceneLoadStatus.MissingFile, "Project directory does not exist.", filePath)
            Catch ex As UnauthorizedAccessException
                Return Failure(SceneLoadStatus.AccessDenied, ex.Message, filePath)
            Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is InvalidDataException OrElse TypeOf ex Is JsonException OrElse TypeOf ex Is ArgumentException OrElse TypeOf ex Is OverflowException
                Return Failure(SceneLoadStatus.InvalidFile, "Cannot read project: " & ex.Message, filePath)
            End Try
        End Function

        ''' <summary>
        ''' Builds a result with no nodes, no warnings, Guid.Empty and no recovery metadata.
        ''' </summary>
        Private Function Failure(status As SceneLoadStatus, message As String, filePath As String) As SceneLoadResult
            Return New SceneLoadResult(status, Nothing, message, filePath)
        End Function

        ''' <summary>
        ''' One seen set and one counter cover all roots, so a node reachable from two roots fails
        ''' just like a cycle does.
        ''' </summary>
        Private Sub ValidateLiveGraph(roots As IEnumerable(Of SceneNode))
            Dim seen As New HashSet(Of SceneNode)()
            Dim count As Integer = 0
            For Each root In roots
                ValidateLiveNode(root, seen, count, 0)
            Next
        End Sub

        ''' <summary>
        ''' count is passed ByRef so the total keeps growing across sibling subtrees and separate
        ''' roots.
        ''' </summary>
        Private Sub ValidateLiveNode(node As SceneNode, seen As HashSet(Of SceneNode), ByRef count As Integer, depth As Integer)
            If node Is Nothing Then Throw New InvalidDataException("Project contains a null node.")
            count += 1
            ' The count is incremented before the check, so the node that pushes the total past
            ' the maximum throws. Depth is checked before the node is recorded.
            If depth > MaximumTreeDepth OrElse count > MaximumNodeCount Then Throw New InvalidDataException("Project tree exceeds supported limits.")
            ' A node met a second time would otherwise be converted again, or forever in a cycle.
            If Not seen.Add(node) Then Throw New InvalidDataException("Project contains a cycle or shared tree node.")
            For Each child In node.Children
                ValidateLiveNode(child, seen, count, depth + 1)
            Next
        End Sub

        ''' <summary>
        ''' Shared by Save and ReadCandidate, so a saved file and a loaded file meet the same rules.
        ''' </summary>
        Private Sub ValidateScene(scene As SceneFile)
            If scene Is Nothing OrElse scene.Roots Is Nothing Then Throw New InvalidDataException("Project roots are missing.")
            ' When recovery metadata is present, the document ID, snapshot, revision and saved
            ' revision must be non-empty, and CapturedUtc must be set with a zero offset. A
            ' timestamp at +02:00 is rejected even if it is otherwise valid.
            If scene.Recovery IsNot Nothing AndAlso (scene.DocumentId = Guid.Empty OrElse scene.Recovery.SnapshotId = Guid.Empty OrElse scene.Recovery.Revision = Guid.Empty OrElse scene.Recovery.SavedRevision = Guid.Empty OrElse scene.Recovery.CapturedUtc = Nothing OrElse scene.Recovery.CapturedUtc.Offset <> TimeSpan.Zero) Then
                Throw New InvalidDataException("Recovery metadata is incomplete or invalid.")
            End If
            ' A single ID set and counter span all roots, matching the live-graph check on Save.
            Dim ids As New HashSet(Of Guid)()
            Dim count As Integer = 0
            For Each node In scene.Roots
                ValidateNode(node, scene.Version, ids, count, 0)
            Next
        End Sub

        ''' <summary>
        ''' Each check throws on its first failure, in the order written. Several DTO conversions
        ''' are called only so their validation errors surface here, and their results are
        ''' discarded.
        ''' </summary>
        Private Sub ValidateNode(node As SceneNodeDto, version As Integer, ids As HashSet(Of Guid), ByRef count As Integer, depth As Integer)
            If node Is Nothing Then Throw New InvalidDataException("Project contains a null node.")
            count += 1
            If depth > MaximumTreeDepth OrElse count > MaximumNodeCount Then Throw New InvalidDataException("Project tree exceeds supported limits.")
            ' Version-1 files carry no NodeId, so only later versions need unique, non-empty IDs;
            ' FromDto gives ID-less nodes fresh identities.
            If version >= 2 Then
                If node.NodeId = Guid.Empty OrElse Not ids.Add(node.NodeId) Then Throw New InvalidDataException("Project contains missing or duplicate node IDs.")
            End If
            ' These numeric values are tested before the Enum.IsDefined check, so they get their
            ' own message, which includes the number.
            If node.Primitive = CType(4, SceneNode.PrimitiveType) OrElse
               node.Primitive = CType(24, SceneNode.PrimitiveType) OrElse
               node.Primitive = CType(25, SceneNode.PrimitiveType) Then
                Throw New InvalidDataException(String.Format("Project contains a removed infinite primitive (ID {0}).", CInt(CByte(node.Primitive))))
            End If
            If Not [Enum].IsDefined(GetType(SceneNode.PrimitiveType), node.Primitive) OrElse Not [Enum].IsDefined(GetType(SceneNode.BooleanMode), node.BooleanOperation) Then Throw New InvalidDataException("Project contains an unsupported primitive or boolean operation.")
            ' Kind and CsgOperation are mandatory only from version 3; older files get them from
            ' migration, which runs after this validation.
            If version >= 3 Then
                If Not node.Kind.HasValue OrElse Not [Enum].IsDefined(GetType(SceneNode.SceneNodeKind), node.Kind.Value) Then Throw New InvalidDataException("Project node kind is missing or unsupported.")
                ' A stored primitive value of 0 means no primitive: Primitive nodes must have a
                ' non-zero value and all other kinds must have zero.
                If node.Kind.Value = SceneNode.SceneNodeKind.Primitive AndAlso CByte(node.Primitive) = CByte(0) Then Throw New InvalidDataException("Primitive node has no primitive type.")
                If node.Kind.Value <> SceneNode.SceneNodeKind.Primitive AndAlso CByte(node.Primitive) <> CByte(0) Then Throw New InvalidDataException("Non-primitive node contains primitive geometry.")
                If Not node.CsgOperation.HasValue OrElse Not [Enum].IsDefined(GetType(SceneNode.BooleanMode), node.CsgOperation.Value) Then Throw New InvalidDataException("CSG operation is missing or unsupported.")
                If Not Single.IsFinite(node.CsgBlendRadius) OrElse node.CsgBlendRadius < 0.0F Then Throw New InvalidDataException("Invalid CSG blend radius.")
            End If
            ' Any vector may be absent, and FromDto then uses its default. When present it must
            ' hold exactly three finite values.
            ValidateVector(node.Position, "position")
            ValidateVector(node.RotationEulerDegrees, "rotation")
            ValidateVector(node.Scale, "scale")
            ValidateVector(node.Pivot, "pivot")
            ValidateVector(node.Shear, "shear")
            ' Only exact zeros are rejected; negative scale components pass.
            If node.Scale IsNot Nothing AndAlso node.Scale.Any(Function(value) value = 0.0F) Then Throw New InvalidDataException("Scale cannot be zero.")
            ' The self-field mode is checked in the same condition, so an unknown mode produces
            ' the smoothing-radius message.
            If Not Single.IsFinite(node.SmoothingRadius) OrElse node.SmoothingRadius < 0.0F OrElse
               Not Single.IsFinite(node.SelfSmoothRadius) OrElse node.SelfSmoothRadius < 0.0F OrElse
               Not Single.IsFinite(node.EdgeSoftness) OrElse node.EdgeSoftness < 0.0F OrElse
               Not Single.IsFinite(node.CsgEdgeSoftness) OrElse node.CsgEdgeSoftness < 0.0F OrElse
               Not [Enum].IsDefined(GetType(SceneNode.SelfFieldMode), node.SelfFieldModeValue) Then Throw New InvalidDataException("Smoothing radii must be finite and non-negative.")
            ' The smoothing and CSG blends each need a known shape and a step count from 1 to 16.
            If Not [Enum].IsDefined(GetType(SceneNode.BlendShape), node.SmoothingShape) OrElse Not [Enum].IsDefined(GetType(SceneNode.BlendShape), node.CsgBlendShape) OrElse
               node.SmoothingSteps < 1 OrElse node.SmoothingSteps > 16 OrElse node.CsgBlendSteps < 1 OrElse node.CsgBlendSteps > 16 Then
                Throw New InvalidDataException("Blend shapes must be known, with 1 to 16 steps.")
            End If
            ' The layer count may run from 1 to MaximumTreeDepth, which is 32. Spacing must be
            ' finite and fall in the range (0, 1000000].
            If node.OnionLayerCount < 1 OrElse node.OnionLayerCount > MaximumTreeDepth OrElse
                Not Single.IsFinite(node.OnionLayerSpacing) OrElse node.OnionLayerSpacing <= 0.0F OrElse node.OnionLayerSpacing > 1000000.0F Then
                Throw New InvalidDataException("Onion layers require a count from 1 to 32 and finite, positive spacing.")
            End If
            ' The angle must lie in (0, 360]; the DTO default of 360 passes.
            If Not Single.IsFinite(node.RevolutionAngleDegrees) OrElse node.RevolutionAngleDegrees <= 0.0F OrElse node.RevolutionAngleDegrees > 360.0F Then
                Throw New InvalidDataException("Revolution angle must be greater than 0 and at most 360 degrees.")
            End If
            If node.Extruder < 0 OrElse node.Extruder > 7 Then Throw New InvalidDataException("The extruder must be between 0 and 7.")
            ' The converted material is discarded; this call only raises a material's validation
            ' error during validation.
            If node.Material IsNot Nothing Then node.Material.ToMaterial()
            ' Called only for its validation: malformed keys or an invalid animation throw here.
            node.ToAnimation()
            If Not Single.IsFinite(node.TimelineLength) OrElse node.TimelineLength < 0.01F OrElse node.TimelineLength > 100000.0F OrElse node.TimelineFps < 1 OrElse node.TimelineFps > 240 Then Throw New InvalidDataException("The timeline must be 0.01 to 100000 seconds long at 1 to 240 frames a second.")
            If Not Single.IsFinite(node.BoneLength) OrElse node.BoneLength < 0.0001F OrElse node.BoneLength > 1000000.0F OrElse node.IkChain < 1 OrElse node.IkChain > 16 Then Throw New InvalidDataException("A bone needs a positive length and an IK chain of 1 to 16 bones.")
            ' Per-kind object values are checked only when a Kind is present, which is always the
            ' case from version 3.
            Dim objectError = If(node.Kind.HasValue, SceneObjects.ValidationError(node.Kind.Value, node.ObjectValues), Nothing)
            If objectError IsNot Nothing Then Throw New InvalidDataException(objectError)
            ' Builds and discards the camera dolly so that malformed spline data fails validation.
            node.ToDolly()
            If Not Single.IsFinite(node.SkinSharpness) OrElse node.SkinSharpness < 1.0F OrElse node.SkinSharpness > 8.0F Then Throw New InvalidDataException("A skin's sharpness must be between 1 and 8.")
            If Not [Enum].IsDefined(GetType(SceneNode.MaterialBlend), node.SmoothingMaterialBlend) OrElse Not [Enum].IsDefined(GetType(SceneNode.MaterialBlend), node.CsgMaterialBlend) OrElse
               Not Single.IsFinite(node.SmoothingMaterialWidth) OrElse node.SmoothingMaterialWidth < 0.0F OrElse
               Not Single.IsFinite(node.CsgMaterialWidth) OrElse node.CsgMaterialWidth < 0.0F Then
                Throw New InvalidDataException("Material blends must be known, with a finite, nonnegative width.")
            End If
            ' An empty array is treated the same as no deformation.
            If node.Deformation IsNot Nothing AndAlso node.Deformation.Length <> 0 Then
                Dim deformationError As String
                Try
                    ' An ArgumentException from FromArray is caught and its message rethrown as
                    ' InvalidDataException, so the text matches other validation failures.
                    deformationError = PrimitiveDeformation.FromArray(node.Deformation).ValidationError()
                Catch ex As ArgumentException
                    deformationError = ex.Message
                End Try
                If deformationError IsNot Nothing Then Throw New InvalidDataException(deformationError)
            End If
            Dim elongation = If(node.Elongation, Array.Empty(Of Single)())
            ' Elongation is either absent or empty, or exactly three values in [0, 1000000].
            If elongation.Length <> 0 AndAlso (elongation.Length <> 3 OrElse elongation.Any(Function(v) Not Single.IsFinite(v) OrElse v < 0.0F OrElse v > 1000000.0F)) Then Throw New InvalidDataException("Elongation requires three finite, nonnegative axis values.")
            ' All-zero elongation such as {0, 0, 0} is allowed for any primitive. {0.5, 0, 0} also
            ' requires the catalog to report exact elongation support.
            If elongation.Length = 3 AndAlso elongation.Any(Function(v) v > 0.0F) AndAlso Not PrimitiveCatalog.SupportsExactElongation(node.Primitive) Then Throw New InvalidDataException("Exact elongation is not supported for this asymmetric primitive.")
            ' Missing parameters count as an empty array, so a Sphere with none fails the
            ' single-value requirement below.
            Dim values = If(node.PrimitiveParameters, Array.Empty(Of Single)())
            If values.Any(Function(value) Not Single.IsFinite(value)) Then Throw New InvalidDataException("Primitive parameters must be finite.")
            ' The built-in shapes need an exact count of strictly positive values; for example a
            ' Box with {1, 2, 0} fails.
            Select Case node.Primitive
                Case SceneNode.PrimitiveType.Sphere
                    RequirePositive(values, 1)
                Case SceneNode.PrimitiveType.Box
                    RequirePositive(values, 3)
                Case SceneNode.PrimitiveType.Cylinder, SceneNode.PrimitiveType.Torus, SceneNode.PrimitiveType.Capsule, SceneNode.PrimitiveType.Cone
                    RequirePositive(values, 2)
                Case Else
                    ' Values below 8 not listed above get no parameter check here; values of 8 and
                    ' above are validated by the catalog.
                    If CByte(node.Primitive) >= 8 Then
                        Dim primitiveError = PrimitiveCatalog.ValidationError(node.Primitive, values)
                        If primitiveError IsNot Nothing Then Throw New InvalidDataException(primitiveError)
                    End If
            End Select
            If node.Children IsNot Nothing Then
                For Each child In node.Children
                    ' Depth grows by one per level, while the ID set and count stay shared.
                    ValidateNode(child, version, ids, count, depth + 1)
                Next
            End If
        End Sub

        Private Sub ValidateVector(values As Single(), label As String)
            ' Nothing is accepted here and handled by the callers' defaults.
            If values IsNot Nothing AndAlso (values.Length <> 3 OrElse values.Any(Function(value) Not Single.IsFinite(value))) Then Throw New InvalidDataException(String.Format("Invalid {0}: expected three finite values.", label))
        End Sub

        ''' <summary>
        ''' Runs only for files below version 3, after validation has bounded their depth and size,
        ''' and rewrites each DTO in place. Every node first gets a Union operation with a zero
        ''' blend radius, then its kind is inferred.
        ''' </summary>
        Private Sub MigrateNodeKind(node As SceneNodeDto, warnings As List(Of String))
            node.CsgOperation = SceneNode.BooleanMode.Union
            node.CsgBlendRadius = 0.0F
            ' Any stored primitive makes the node a Primitive, even when its name looks like a
            ' boolean group.
            If CByte(node.Primitive) <> CByte(0) Then
                node.Kind = SceneNode.SceneNodeKind.Primitive
                ' Before V3 Boolean groups used marker primitives. Only those generated
                ' groups retained a predictable name; the prefix is now untrusted display
                ' metadata, but is the best available evidence during migration.
                If (If(node.Name, "")).Contains("Union") OrElse (If(node.Name, "")).Contains("Subtract") OrElse (If(node.Name, "")).Contains("Intersect") Then warnings.Add($"'{node.Name}' is now treated as its stored primitive type. Its name no longer hides geometry.")
            Else
                ' Names must match exactly and with case; "Subtract" becomes a Subtract CSG node,
                ' while "Subtract 1" stays a Group.
                node.Kind = SceneNode.SceneNodeKind.Group
                Select Case node.Name
                    Case "Union", "SmoothUnion", "Subtract", "Intersect"
                        node.Kind = SceneNode.SceneNodeKind.Csg
                        If node.Name = "Subtract" Then node.CsgOperation = SceneNode.BooleanMode.Subtract
                        If node.Name = "Intersect" Then node.CsgOperation = SceneNode.BooleanMode.Intersect
                        ' SmoothUnion carries its smoothing radius over as the CSG blend radius,
                        ' with the operation left as Union.
                        If node.Name = "SmoothUnion" Then node.CsgBlendRadius = node.SmoothingRadius
                        warnings.Add($"Legacy '{node.Name}' was inferred as a CSG container. Review its operand order and result.")
                End Select
            End If
            ' Recurses into every child so that the whole tree is migrated.
            If node.Children IsNot Nothing Then
                For Each child In node.Children
                    MigrateNodeKind(child, warnings)
                Next
            End If
        End Sub

        Private Sub RequirePositive(values As Single(), required As Integer)
            ' Requires exactly the stated number of values, each greater than zero; {1, 1} fails
            ' for a Box because three values are needed.
            If values.Length <> required OrElse values.Any(Function(value) value <= 0.0F) Then Throw New InvalidDataException(String.Format("Primitive requires {0} positive parameters.", required))
        End Sub

        ''' <summary>
        ''' Serializes a material using the same representation as saved
        ''' projects, without involving filesystem UI.  This is intended
        ''' for focused model-level tests and transport of a material value.
        ''' </summary>
        Public Function ToMaterialDto(material As SurfaceMaterial) As MaterialDto
            ' Values equal to the defaults are written as Nothing. UvScale (1, 1), UvOffset (0, 0)
            ' and no maps are omitted, and MaterialDto.ToMaterial restores the same defaults, so
            ' the round trip gives back the same values.
            Return New MaterialDto With {
                .Color = ToArray(material.Color),
                .Metallic = material.Metallic,
                .Roughness = material.Roughness,
                .Emission = material.Emission,
                .Transmission = material.Transmission,
                .RefractiveIndex = material.RefractiveIndex,
                .HeightAmount = material.HeightAmount,
                .HeightMid = material.HeightMid,
                .Mapping = material.Mapping,
                .Tiling = material.Tiling,
                .NormalStrength = material.NormalStrength,
                .Maps = If(material.HasMaps, material.Maps(), Nothing),
                .UvScale = If(material.UvScale = Numerics.Vector2.One, Nothing, New Single() {
                    material.UvScale.X,
                    material.UvScale.Y
                }),
                .UvOffset = If(material.UvOffset = Numerics.Vector2.Zero, Nothing, New Single() {
                    material.UvOffset.X,
                    material.UvOffset.Y
                }),
                .UvRotation = material.UvRotation
            }
        End Function

        ''' <summary>
        ''' Maps one live node, with its subtree, to the serialized form. Save has already rejected
        ''' cycles and oversized graphs before this recursion runs.
        ''' </summary>
        Private Function ToDto(node As SceneNode) As SceneNodeDto
            Dim dto As New SceneNodeDto With {.Kind = node.Kind, .CsgOperation = node.CsgOperation, .CsgBlendRadius = node.CsgBlendRadius, .NodeId = node.NodeId, .Name = node.Name, .IsVisible = node.IsVisible, .Primitive = node.Primitive}
            ' The parameters are cloned, so the DTO does not share an array with the live node.
            dto.PrimitiveParameters = If(node.PrimitiveParameters Is Nothing, Array.Empty(Of Single)(), CType(node.PrimitiveParameters.Clone(), Single()))
            dto.RevolutionAngleDegrees = node.RevolutionAngleDegrees
            dto.BooleanOperation = node.BooleanOperation
            dto.SmoothingRadius = node.SmoothingRadius : dto.SmoothingShape = node.SmoothingShape : dto.SmoothingSteps = node.SmoothingSteps
            dto.CsgBlendShape = node.CsgBlendShape : dto.CsgBlendSteps = node.CsgBlendSteps
            dto.EdgeSoftness = node.EdgeSoftness : dto.CsgEdgeSoftness = node.CsgEdgeSoftness
            dto.SelfSmoothRadius = node.SelfSmoothRadius : dto.SelfFieldModeValue = node.SelfFieldModeValue
            dto.OnionLayerCount = node.OnionLayerCount : dto.OnionLayerSpacing = node.OnionLayerSpacing
            dto.Elongation = ToArray(node.Elongation)
            ' No deformation is written as Nothing; validation treats that as absent.
            dto.Deformation = If(node.Deformation.IsNone, Nothing, node.Deformation.ToArray())
            dto.Extruder = node.Extruder
            ' Each channel is flattened by WriteKeys, and an empty channel becomes Nothing.
            dto.PositionKeys = SceneNodeDto.WriteKeys(node.Animation.Keys(AnimationChannel.Position))
            dto.RotationKeys = SceneNodeDto.WriteKeys(node.Animation.Keys(AnimationChannel.Rotation))
            dto.ScaleKeys = SceneNodeDto.WriteKeys(node.Animation.Keys(AnimationChannel.Scale))
            dto.TimelineLength = node.TimelineLength : dto.TimelineFps = node.TimelineFps : dto.TimelineLoop = node.TimelineLoop
            dto.BoneLength = node.BoneLength : dto.IkTarget = node.IkTarget : dto.IkChain = node.IkChain
            dto.SkinRoot = node.SkinRoot : dto.SkinSharpness = node.SkinSharpness : dto.SkinDepth = node.SkinDepth
            ' Empty mesh fields are written as Nothing. FromDto maps Nothing back to an empty
            ' string or empty arrays.
            dto.MeshSource = If(String.IsNullOrEmpty(node.MeshSource), Nothing, node.MeshSource)
            dto.MeshJoints = If(node.MeshJoints.Length = 0, Nothing, node.MeshJoints)
            dto.MeshSmoothAngle = node.MeshSmoothAngle
            dto.MeshClips = If(node.MeshClips.Length = 0, Nothing, node.MeshClips.Select(Function(c) New ClipDto With {.Name = c.Name, .Source = c.Source}).ToArray())
            dto.MeshStrips = If(node.MeshStrips.Length = 0, Nothing, node.MeshStrips.Select(Function(t) New StripDto With {.Clip = t.Clip, .Start = t.Start, .Length = t.Length, .Trim = t.Trim, .Speed = t.Speed, .Repeats = t.Repeats, .InPlace = t.InPlace}).ToArray())
            ' Omitted only when every slot is Nothing; otherwise empty slots stay in place as
            ' Nothing entries so the positions are kept.
            dto.MeshMaterials = If(node.MeshMaterials.All(Function(m) m Is Nothing), Nothing, node.MeshMaterials.Select(Function(m) If(m Is Nothing, Nothing, ToMaterialDto(m))).ToArray())
            dto.Rig = RigDto.FromRig(node.Rig)
            dto.ObjectValues = node.ObjectValues
            ' Points are flattened to x, y, z triples; two points become six values.
            dto.DollyPoints = If(node.Dolly Is Nothing, Nothing, node.Dolly.Points().SelectMany(Function(point) {point.X, point.Y, point.Z}).ToArray())
            dto.DollyTimes = node.Dolly?.Times()
            dto.DollyHolds = node.Dolly?.Holds()
            ' Without a dolly the ease is written as Smooth, which is the DTO's own default.
            dto.DollyEase = If(node.Dolly Is Nothing, KeyEase.Smooth, node.Dolly.Ease)
            dto.SmoothingMaterialBlend = node.SmoothingMaterialBlend : dto.SmoothingMaterialWidth = node.SmoothingMaterialWidth
            dto.CsgMaterialBlend = node.CsgMaterialBlend : dto.CsgMaterialWidth = node.CsgMaterialWidth
            ' The default material is omitted, and FromDto restores SurfaceMaterial.Default when
            ' it is missing.
            dto.Material = If(node.Material.Equals(SurfaceMaterial.Default), Nothing, ToMaterialDto(node.Material))
            dto.Position = ToArray(node.Transform.Position)
            dto.RotationEulerDegrees = ToArray(node.Transform.RotationEulerDegrees)
            dto.Scale = ToArray(node.Transform.Scale)
            dto.Pivot = ToArray(node.Transform.Pivot)
            ' A zero shear is omitted and reads back as zero.
            dto.Shear = If(node.Transform.Shear = Numerics.Vector3.Zero, Nothing, ToArray(node.Transform.Shear))
            ' Always a list, even for a leaf, so saved files carry an empty Children array.
            dto.Children = New List(Of SceneNodeDto)()
            If node.Children IsNot Nothing Then
                For Each child In node.Children
                    dto.Children.Add(ToDto(child))
                Next
            End If
            Return dto
        End Function

        ''' <summary>
        ''' Expects a DTO that has been validated and, for older files, migrated, so Kind and
        ''' CsgOperation are guaranteed to hold values.
        ''' </summary>
        Private Function FromDto(dto As SceneNodeDto, usedNodeIds As HashSet(Of Guid)) As SceneNode
            Dim node As New SceneNode(dto.Name) With {.IsVisible = dto.IsVisible, .Primitive = dto.Primitive, .Kind = dto.Kind.Value, .CsgOperation = dto.CsgOperation.Value, .CsgBlendRadius = dto.CsgBlendRadius}
            ' Cloned, so the new node does not share the DTO's array.
            node.PrimitiveParameters = If(dto.PrimitiveParameters Is Nothing, Array.Empty(Of Single)(), CType(dto.PrimitiveParameters.Clone(), Single()))
            node.RevolutionAngleDegrees = dto.RevolutionAngleDegrees
            node.BooleanOperation = dto.BooleanOperation
            node.SmoothingRadius = dto.SmoothingRadius : node.SmoothingShape = dto.SmoothingShape : node.SmoothingSteps = dto.SmoothingSteps
            node.CsgBlendShape = dto.CsgBlendShape : node.CsgBlendSteps = dto.CsgBlendSteps
            node.EdgeSoftness = dto.EdgeSoftness : node.CsgEdgeSoftness = dto.CsgEdgeSoftness
            node.SelfSmoothRadius = dto.SelfSmoothRadius : node.SelfFieldModeValue = dto.SelfFieldModeValue
            node.OnionLayerCount = dto.OnionLayerCount : node.OnionLayerSpacing = dto.OnionLayerSpacing
            ' Missing or short elongation falls back to zero.
            node.Elongation = ToVector(dto.Elongation, Numerics.Vector3.Zero)
            node.Deformation = PrimitiveDeformation.FromArray(dto.Deformation)
            node.Extruder = dto.Extruder
            node.Animation = dto.ToAnimation()
            node.TimelineLength = dto.TimelineLength : node.TimelineFps = dto.TimelineFps : node.TimelineLoop = dto.TimelineLoop
            node.BoneLength = dto.BoneLength : node.IkTarget = dto.IkTarget : node.IkChain = dto.IkChain
            node.SkinRoot = dto.SkinRoot : node.SkinSharpness = dto.SkinSharpness
            ' SkinDepth is clamped instead of validated; 40 becomes 32 and -1 becomes 0.
            node.SkinDepth = System.Math.Clamp(dto.SkinDepth, 0, MaximumTreeDepth)
            node.MeshSource = If(dto.MeshSource, "")
            node.MeshJoints = If(dto.MeshJoints, Array.Empty(Of Guid)())
            ' A non-finite angle becomes 0 and any other value is clamped to 0–180, so 270 becomes
            ' 180.
            node.MeshSmoothAngle = If(Single.IsFinite(dto.MeshSmoothAngle), System.Math.Clamp(dto.MeshSmoothAngle, 0.0F, 180.0F), 0.0F)
            ' Nothing entries in the clip and strip arrays are dropped.
            node.MeshClips = If(dto.MeshClips, Array.Empty(Of ClipDto)()).Where(Function(c) c IsNot Nothing).Select(Function(c) New AnimationClip(c.Name, c.Source)).ToArray()
            node.MeshStrips = If(dto.MeshStrips, Array.Empty(Of StripDto)()).Where(Function(t) t IsNot Nothing).Select(Function(t) New ClipStrip(t.Clip, t.Start, t.Length, t.Trim, t.Speed, t.Repeats, t.InPlace)).ToArray()
            ' Empty material slots stay Nothing, so their positions are kept.
            node.MeshMaterials = If(dto.MeshMaterials, Array.Empty(Of MaterialDto)()).Select(Function(m) If(m Is Nothing, Nothing, m.ToMaterial())).ToArray()
            node.Rig = If(dto.Rig Is Nothing, NodeRig.None, dto.Rig.ToRig())
            node.ObjectValues = dto.ObjectValues
            node.Dolly = dto.ToDolly()
            node.SmoothingMaterialBlend = dto.SmoothingMaterialBlend : node.SmoothingMaterialWidth = dto.SmoothingMaterialWidth
            node.CsgMaterialBlend = dto.CsgMaterialBlend : node.CsgMaterialWidth = dto.CsgMaterialWidth
            node.Material = If(dto.Material Is Nothing, SurfaceMaterial.Default, dto.Material.ToMaterial())
            ' Any vector that is absent falls back to zero, or to one for scale.
            node.Transform = New TransformComponent() With {
                .Position = ToVector(dto.Position, Numerics.Vector3.Zero),
                .RotationEulerDegrees = ToVector(dto.RotationEulerDegrees, Numerics.Vector3.Zero),
                .Scale = ToVector(dto.Scale, Numerics.Vector3.One),
                .Pivot = ToVector(dto.Pivot, Numerics.Vector3.Zero),
                .Shear = ToVector(dto.Shear, Numerics.Vector3.Zero)
            }
            ' The constructor assigns a fresh identity. Retain valid persisted
            ' IDs, replacing only missing or duplicate values.
            If dto.NodeId <> Guid.Empty AndAlso usedNodeIds.Add(dto.NodeId) Then
                node.SetNodeIdForClone(dto.NodeId)
            Else
                ' The fresh ID is also recorded, so a later persisted node carrying the same value
                ' gets its own fresh ID instead of a duplicate.
                usedNodeIds.Add(node.NodeId)
            End If
            If dto.Children IsNot Nothing Then
                For Each child In dto.Children
                    ' Nothing children are skipped.
                    If child IsNot Nothing Then node.Children.Add(FromDto(child, usedNodeIds))
                Next
            End If
            Return node
        End Function

        Private Function ToArray(value As Numerics.Vector3) As Single()
            ' Packs a vector in x, y, z order.
            Return {value.X, value.Y, value.Z}
        End Function

        Private Function ToVector(values As Single(), fallback As Numerics.Vector3) As Numerics.Vector3
            ' Absent or short arrays give the fallback; any values beyond the third are ignored.
            If values Is Nothing OrElse values.Length < 3 Then Return fallback
            Return New Numerics.Vector3(values(0), values(1), values(2))
        End Function

        ''' <summary>
        ''' Metadata stored alongside a project so that an interrupted
        ''' session can be recovered without ambiguity.
        ''' </summary>
        Public NotInheritable Class RecoveryMetadata
            ''' <summary>Identity of the autosave slot for one document.</summary>
            Public Property SnapshotId As Guid
            ''' <summary>
            ''' Must be non-empty whenever recovery metadata is present; ValidateScene enforces
            ''' this.
            ''' </summary>
            Public Property Revision As Guid
            ''' <summary>
            ''' Subject to the same non-empty rule.
            ''' </summary>
            Public Property SavedRevision As Guid
            ''' <summary>
            ''' ValidateScene applies no check to this field.
            ''' </summary>
            Public Property SourcePath As String
            ''' <summary>
            ''' Must be set and have a zero offset.
            ''' </summary>
            Public Property CapturedUtc As DateTimeOffset
        End Class

        ''' <summary>
        ''' One complete scene document.
        ''' Version 2 also carries a stable NodeId for every node.
        ''' </summary>
        <DebuggerDisplay("Scene v{Version}, Roots={If(Roots, New List(Of SceneNodeDto)).Count}")>
        Public Class SceneFile
            ''' <summary>
            ''' Drives version-specific validation and migration. Save always writes CurrentVersion.
            ''' </summary>
            Public Property Version As Integer
            ''' <summary>
            ''' Must be present as a JSON array; ReadCandidate and ValidateScene both reject a
            ''' missing list.
            ''' </summary>
            Public Property Roots As List(Of SceneNodeDto)
            ''' <summary>Persistent document identity, present only in current projects.</summary>
            Public Property DocumentId As Guid
            ''' <summary>Optional recovery metadata; used only by recovery files.</summary>
            Public Property Recovery As RecoveryMetadata
        End Class

        Public Class ClipDto
            ''' <summary>
            ''' These defaults apply when the JSON omits a field.
            ''' </summary>
            Public Property Name As String = "Clip"
            Public Property Source As String = ""
        End Class

        Public Class StripDto
            ''' <summary>
            ''' An integer passed straight to ClipStrip.
            ''' </summary>
            Public Property Clip As Integer
            Public Property Start As Single
            ''' <summary>
            ''' When omitted, Length and Speed default to 1.
            ''' </summary>
            Public Property Length As Single = 1.0F
            Public Property Trim As Single
            Public Property Speed As Single = 1.0F
            Public Property Repeats As Boolean
            Public Property InPlace As Boolean
        End Class

        Public Class RigDto
            ' Optional IK pole node id (absent in older data).
            Public Property IkPole As Guid
            Public Property IkOrient As Boolean
            Public Property Limited As Boolean
            Public Property LimitMin As Single()
            Public Property LimitMax As Single()
            ' Optional extra constraints. Absent in older data.
            Public Property Constraints As ConstraintDto()

            ''' <summary>
            ''' A missing or empty rig is written as Nothing, and FromDto maps that back to
            ''' NodeRig.None.
            ''' </summary>
            Public Shared Function FromRig(rig As NodeRig) As RigDto
                If rig Is Nothing OrElse rig.IsNone Then Return Nothing
                Return New RigDto With {
                    .IkPole = rig.IkPole,
                    .IkOrient = rig.IkOrient,
                    .Limited = rig.Limited,
                    .LimitMin = New Single() {rig.LimitMin.X, rig.LimitMin.Y, rig.LimitMin.Z},
                    .LimitMax = New Single() {rig.LimitMax.X, rig.LimitMax.Y, rig.LimitMax.Z},
                    .Constraints = If(rig.ConstraintCount = 0, Nothing,
                        rig.Constraints().Select(Function(c) New ConstraintDto With {.Kind = c.Kind, .Target = c.Target, .Influence = c.Influence}).ToArray())
                }
            End Function

            ''' <summary>
            ''' The lengths are checked before indexing, absent limits are passed as empty Nullable
            ''' values, and Nothing constraint entries are dropped. The built rig's own validation
            ''' error is then rethrown as InvalidDataException.
            ''' </summary>
            Public Function ToRig() As NodeRig
                If (LimitMin IsNot Nothing AndAlso LimitMin.Length <> 3) OrElse (LimitMax IsNot Nothing AndAlso LimitMax.Length <> 3) Then Throw New InvalidDataException("Rotation limits need three values each.")
                Dim nodeConstraints = If(Me.Constraints, Array.Empty(Of ConstraintDto)()).Where(Function(c) c IsNot Nothing).Select(Function(c) New NodeConstraint(c.Kind, c.Target, c.Influence))
                Dim rig As New NodeRig(IkPole, IkOrient, Limited, If(LimitMin Is Nothing, CType(Nothing, Numerics.Vector3?), New Numerics.Vector3(LimitMin(0), LimitMin(1), LimitMin(2))), If(LimitMax Is Nothing, CType(Nothing, Numerics.Vector3?), New Numerics.Vector3(LimitMax(0), LimitMax(1), LimitMax(2))), nodeConstraints)
                Dim rigError = rig.ValidationError()
                If rigError IsNot Nothing Then Throw New InvalidDataException(rigError)
                Return rig
            End Function
        End Class

        Public Class ConstraintDto
            Public Property Kind As ConstraintKind
            Public Property Target As Guid
            ''' <summary>
            ''' Full influence when the field is omitted.
            ''' </summary>
            Public Property Influence As Single = 1.0F
        End Class

        Public Class MaterialDto
            Public Property Color As Single()
            Public Property Metallic As Single
            ''' <summary>
            ''' The default applies when the JSON omits this field.
            ''' </summary>
            Public Property Roughness As Single = 0.5F
            Public Property Emission As Single
            Public Property Mapping As TextureMapping
            Public Property Tiling As Single = 1.0F
            Public Property NormalStrength As Single = 1.0F
            Public Property Maps As String()
            Public Property Transmission As Single
            Public Property RefractiveIndex As Single = 1.5F
            Public Property HeightAmount As Single = 0.05F
            Public Property HeightMid As Single = 0.5F
            Public Property UvScale As Single()
            Public Property UvOffset As Single()
            Public Property UvRotation As Single

            Public Function ToMaterial() As SurfaceMaterial
                ' The colour must have exactly three components and is required whenever a
                ' material object is present.
                If Color Is Nothing OrElse Color.Length <> 3 Then Throw New InvalidDataException("A material's colour needs three values.")
                ' No more than seven texture slots are accepted.
                If Maps IsNot Nothing AndAlso Maps.Length > 7 Then Throw New InvalidDataException("A material has too many texture slots.")
                If (UvScale IsNot Nothing AndAlso UvScale.Length <> 2) OrElse (UvOffset IsNot Nothing AndAlso UvOffset.Length <> 2) Then Throw New InvalidDataException("A material's texture scale and shift need two values each.")
                ' An absent scale means (1, 1) and an absent offset means (0, 0), mirroring what
                ' ToMaterialDto omits.
                Dim scale = If(UvScale Is Nothing, Numerics.Vector2.One, New Numerics.Vector2(UvScale(0), UvScale(1)))
                Dim offset = If(UvOffset Is Nothing, Numerics.Vector2.Zero, New Numerics.Vector2(UvOffset(0), UvOffset(1)))
                Dim material As New SurfaceMaterial(New Numerics.Vector3(Color(0), Color(1), Color(2)), Metallic, Roughness, Emission, Mapping, Tiling, NormalStrength, Maps, Transmission, RefractiveIndex, HeightAmount, HeightMid, scale, offset, UvRotation)
                ' The constructed material's own validation decides the remaining ranges.
                Dim materialError = material.ValidationError()
                If materialError IsNot Nothing Then Throw New InvalidDataException(materialError)
                Return material
            End Function
        End Class

        Public Class SceneNodeDto
            ''' <summary>
            ''' Nullable, so a file below version 3 that lacks these fields can be detected and
            ''' migrated.
            ''' </summary>
            Public Property Kind As SceneNode.SceneNodeKind?
            Public Property CsgOperation As SceneNode.BooleanMode?
            Public Property CsgBlendRadius As Single
            ''' <summary>
            ''' Guid.Empty when absent, which version-1 files rely on.
            ''' </summary>
            Public Property NodeId As Guid
            Public Property Name As String
            Public Property IsVisible As Boolean
            Public Property Primitive As SceneNode.PrimitiveType
            Public Property PrimitiveParameters As Single()
            ''' <summary>
            ''' The default of a full revolution passes validation when the field is omitted.
            ''' </summary>
            Public Property RevolutionAngleDegrees As Single = 360.0F
            Public Property BooleanOperation As SceneNode.BooleanMode
            Public Property SmoothingRadius As Single
            Public Property SmoothingShape As SceneNode.BlendShape
            ''' <summary>
            ''' The default step counts, layer values and timeline values below all fall inside the
            ''' ranges ValidateNode accepts.
            ''' </summary>
            Public Property SmoothingSteps As Integer = 4
            Public Property CsgBlendShape As SceneNode.BlendShape
            Public Property CsgBlendSteps As Integer = 4
            Public Property EdgeSoftness As Single
            Public Property CsgEdgeSoftness As Single
            Public Property SelfSmoothRadius As Single
            Public Property SelfFieldModeValue As SceneNode.SelfFieldMode
            Public Property OnionLayerCount As Integer = 1
            Public Property OnionLayerSpacing As Single = 0.3F
            Public Property Elongation As Single()
            Public Property Deformation As Single()
            Public Property Extruder As Integer
            Public Property Material As MaterialDto
            Public Property SmoothingMaterialBlend As SceneNode.MaterialBlend = SceneNode.MaterialBlend.Smooth
            Public Property SmoothingMaterialWidth As Single
            Public Property CsgMaterialBlend As SceneNode.MaterialBlend = SceneNode.MaterialBlend.Smooth
            Public Property CsgMaterialWidth As Single
            ' Flattened animation keyframes: t, x, y, z, ease,
            ' repeated. Ease is stored in its numeric enum byte.
            Public Property PositionKeys As Single()
            Public Property RotationKeys As Single()
            Public Property ScaleKeys As Single()
            Public Property TimelineLength As Single = 5.0F
            Public Property TimelineFps As Integer = 24
            Public Property TimelineLoop As Boolean = True
            Public Property BoneLength As Single = 1.0F
            Public Property IkTarget As Guid
            Public Property IkChain As Integer = 2
            Public Property Rig As RigDto
            Public Property ObjectValues As Single()
            ' Flattened camera spline: x, y, z for each point. Absent for other nodes.
            Public Property DollyPoints As Single()
            ' Optional parallel spline fields; absent in older projects.
            Public Property DollyTimes As Single()
            Public Property DollyHolds As Single()
            Public Property DollyEase As KeyEase = KeyEase.Smooth
            Public Property SkinRoot As Guid
            Public Property SkinSharpness As Single = 4.0F
            ''' <summary>
            ''' Clamped to the range 0–32 when loaded, not validated.
            ''' </summary>
            Public Property SkinDepth As Integer
            Public Property MeshSource As String
            Public Property MeshJoints As Guid()
            Public Property MeshMaterials As MaterialDto()
            Public Property MeshSmoothAngle As Single
            Public Property MeshClips As ClipDto()
            Public Property MeshStrips As StripDto()
            Public Property Position As Single()
            Public Property RotationEulerDegrees As Single()
            Public Property Scale As Single()
            Public Property Pivot As Single()
            Public Property Shear As Single()
            Public Property Children As List(Of SceneNodeDto)

            ''' <summary>
            ''' Absent or empty points mean no dolly. Otherwise the values must come in triples, so
            ''' seven values throw. Missing times and holds become empty arrays before the dolly
            ''' validates itself.
            ''' </summary>
            Public Function ToDolly() As CameraDolly
                If DollyPoints Is Nothing OrElse DollyPoints.Length = 0 Then Return Nothing
                If DollyPoints.Length Mod 3 <> 0 Then Throw New InvalidDataException("Dolly points need three values each.")
                Dim dolly As New CameraDolly(Enumerable.Range(0, DollyPoints.Length \ 3).Select(Function(i) New Numerics.Vector3(DollyPoints(3 * i), DollyPoints(3 * i + 1), DollyPoints(3 * i + 2))), If(DollyTimes, Array.Empty(Of Single)()), If(DollyHolds, Array.Empty(Of Single)()), DollyEase)
                Dim dollyError = dolly.ValidationError()
                If dollyError IsNot Nothing Then Throw New InvalidDataException(dollyError)
                Return dolly
            End Function

            ''' <summary>
            ''' Reads groups of five values; ten values give two keys, and eleven throw as
            ''' incomplete.
            ''' </summary>
            Private Shared Function ReadKeys(values As Single()) As IEnumerable(Of Keyframe)
                If values Is Nothing Then Return Array.Empty(Of Keyframe)()
                If values.Length Mod 5 <> 0 Then Throw New InvalidDataException("Animation keys are incomplete.")
                ' ToArray builds every key inside this call, so a bad ease value throws here and
                ' not later during enumeration.
                Return Enumerable.Range(0, values.Length \ 5).Select(Function(i)
                        Dim easeValue = values(i * 5 + 4)
                        ' The ease must be a whole number from 0 to 255 before it is narrowed to a
                        ' byte.
                        If easeValue <> MathF.Truncate(easeValue) OrElse easeValue < 0.0F OrElse easeValue > 255.0F Then Throw New InvalidDataException("Unknown key easing.")
                        Return New Keyframe(values(i * 5), New Numerics.Vector3(values(i * 5 + 1), values(i * 5 + 2), values(i * 5 + 3)), CType(CByte(easeValue), KeyEase))
                End Function).ToArray()
            End Function

            ''' <summary>
            ''' Builds all three channels and rethrows the animation's own validation error as
            ''' InvalidDataException.
            ''' </summary>
            Public Function ToAnimation() As NodeAnimation
                Dim animation = NodeAnimation.FromChannels(ReadKeys(PositionKeys), ReadKeys(RotationKeys), ReadKeys(ScaleKeys))
                Dim animationError = animation.ValidationError()
                If animationError IsNot Nothing Then Throw New InvalidDataException(animationError)
                Return animation
            End Function

            Public Shared Function WriteKeys(keys As Keyframe()) As Single()
                ' An empty channel is written as Nothing, and ReadKeys turns Nothing back into no
                ' keys.
                If keys.Length = 0 Then Return Nothing
                ' Each key becomes five values: time, x, y, z and the ease's byte value as a
                ' Single. A key at time 1 with value (2, 3, 4) begins {1, 2, 3, 4, …}.
                Return keys.SelectMany(Function(key) {key.Time, key.Value.X, key.Value.Y, key.Value.Z, CType(CByte(key.Ease), Single)}).ToArray()
            End Function
        End Class
    End Module
End Namespace
