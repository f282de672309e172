' Keeps a library folder in which each direct subfolder holds one saved item, recognised by its
' marker file: an object prefab, a material JSON file or a character file. List scans the
' subfolders into PrefabEntry snapshots. Save and SaveMaterial build a new item in a hidden
' staging folder beside the others. They copy rooted texture files into its textures subfolder and
' rewrite map paths to relative "textures/…" names, then move the finished folder into place. Load
' and LoadMaterial reverse this by resolving relative map paths against the item folder. Rename,
' Delete and WriteThumbnail first locate the item folder through PrefabFolder, and new folder
' names pass through SafeName and UniqueFolder.
Imports BradeZo.BradeZo.Core.Scene.SceneGraph
Imports BradeZo.BradeZo.Utils.Math

Namespace Utils.IO

    ''' <summary>One saved object or material offered by the prefab library.</summary>
    Public NotInheritable Class PrefabEntry

        Private _IsMaterial As Boolean
        Private _IsCharacter As Boolean
        Private _FilePath As String
        Private _Name As String
        Private _ThumbnailPath As String
        Private _Modified As DateTime

        ''' <summary>
        ''' Captures one item as List found it. ThumbnailPath is empty, not Nothing, when no picture
        ''' exists, and List sets at most one of isMaterial and isCharacter.
        ''' </summary>
        Public Sub New(filePath As String, name As String, thumbnailPath As String, modified As DateTime, Optional isMaterial As Boolean = False, Optional isCharacter As Boolean = False)
            _FilePath = filePath
            _Name = name
            _ThumbnailPath = thumbnailPath
            _Modified = modified
            _IsMaterial = isMaterial
            _IsCharacter = isCharacter
        End Sub

        ''' <summary>
        ''' True only when the subfolder had no prefab file but did have a material file.
        ''' </summary>
        Public ReadOnly Property IsMaterial As Boolean
            Get
                Return _IsMaterial
            End Get
        End Property

        ''' <summary>
        ''' True for character items, whose Name is read from the character file rather than taken
        ''' from the folder name.
        ''' </summary>
        Public ReadOnly Property IsCharacter As Boolean
            Get
                Return _IsCharacter
            End Get
        End Property

        ''' <summary>
        ''' Path of the marker file, not of the folder; Load, LoadMaterial, Rename, Delete and
        ''' WriteThumbnail all take this path.
        ''' </summary>
        Public ReadOnly Property FilePath As String
            Get
                Return _FilePath
            End Get
        End Property

        Public ReadOnly Property Name As String
            Get
                Return _Name
            End Get
        End Property

        Public ReadOnly Property ThumbnailPath As String
            Get
                Return _ThumbnailPath
            End Get
        End Property

        ''' <summary>
        ''' Last write time of the marker file in UTC, not of the folder or the thumbnail.
        ''' </summary>
        Public ReadOnly Property Modified As DateTime
            Get
                Return _Modified
            End Get
        End Property
    End Class

    ''' <summary>Finds saved objects inside a library folder.</summary>
    Public Module PrefabLibrary

        ''' <summary>The file that identifies a saved object.</summary>
        Public Const FileName As String = "prefab.pmprefab"
        ''' <summary>The file that identifies a saved material.</summary>
        Public Const MaterialFileName As String = "material.pmmaterial"

        ''' <summary>The version written into material files by this build.</summary>
        Private Const MaterialVersion As Integer = 1

        ''' <summary>The largest material file we will read.</summary>
        Private Const MaximumMaterialBytes As Long = 1024 * 1024

        ''' <summary>The picture that sits beside a saved object.</summary>
        Public Const ThumbnailName As String = "thumbnail.png"
        Private Const TextureFolder As String = "textures"
        ''' <summary>
        ''' SafeName cuts names to this many characters before trimming trailing dots and spaces.
        ''' </summary>
        Private Const MaximumNameLength As Integer = 80

        ''' <summary>
        ''' Lists every saved thing in a folder, one per subfolder, by name.
        ''' A folder without a thumbnail is listed all the same.
        ''' </summary>
        Public Function List(folder As String) As List(Of PrefabEntry)
            Dim items As New List(Of PrefabEntry)
            ' A blank or missing folder gives an empty list rather than an error.
            If String.IsNullOrWhiteSpace(folder) OrElse Not System.IO.Directory.Exists(folder) Then Return items

            ' Only direct subfolders are scanned; loose files in the library folder and deeper
            ' nesting are ignored.
            For Each [sub] As String In System.IO.Directory.EnumerateDirectories(folder)
                Dim file As String = System.IO.Path.Combine([sub], FileName)
                Dim isMaterial As Boolean = False
                Dim isCharacter As Boolean = False

                ' Marker precedence is prefab file, then material file, then character file; a
                ' subfolder with none of them is skipped.
                If Not System.IO.File.Exists(file) Then
                    file = System.IO.Path.Combine([sub], MaterialFileName)
                    isMaterial = System.IO.File.Exists(file)
                    If Not isMaterial Then
                        file = System.IO.Path.Combine([sub], CharacterLibrary.FileName)
                        isCharacter = System.IO.File.Exists(file)
                    End If
                    If Not isMaterial AndAlso Not isCharacter Then Continue For
                End If

                Dim thumbnail As String = System.IO.Path.Combine([sub], ThumbnailName)
                ' Objects and materials are named after their folder, characters after the name
                ' stored in their file.
                Dim name As String = If(isCharacter, CharacterLibrary.ReadName(file), System.IO.Path.GetFileName([sub]))
                items.Add(New PrefabEntry(file, name, If(System.IO.File.Exists(thumbnail), thumbnail, ""), System.IO.File.GetLastWriteTimeUtc(file), isMaterial, isCharacter))
            Next

            ' Ordinal, case-insensitive sort by display name, so "alpha" and "Alpha" sort together
            ' independently of culture.
            items.Sort(Function(a, b) StringComparer.OrdinalIgnoreCase.Compare(a.Name, b.Name))
            Return items
        End Function

        ''' <summary>Strips characters that a file system would refuse.</summary>
        Public Function SafeName(name As String) As String
            ' Nothing becomes empty, and surrounding white space is removed before any other step.
            Dim cleaned As String = If(name, "").Trim()
            Dim invalid As Char() = System.IO.Path.GetInvalidFileNameChars()
            ' Each character the file system rejects in a file name, and each control character,
            ' becomes an underscore, so "a/b" gives "a_b".
            cleaned = New String(cleaned.Select(Function(c) If(invalid.Contains(c) OrElse Char.IsControl(c), "_"c, c)).ToArray())
            ' Truncation comes before the trailing trim, so a cut that ends on dots or spaces
            ' still leaves none at the end.
            If cleaned.Length > MaximumNameLength Then cleaned = cleaned.Substring(0, MaximumNameLength)
            cleaned = cleaned.TrimEnd("."c, " "c)
            ' An input that cleans down to nothing, such as "..." or blanks only, falls back to
            ' "Prefab".
            If cleaned.Length = 0 Then cleaned = "Prefab"
            ' The part before the first dot is compared upper-cased with reserved device names:
            ' "con.txt" has head "CON" and becomes "con.txt_", and "com1" becomes "com1_".
            Dim head As String = cleaned.Split("."c)(0).ToUpperInvariant()
            If {"CON", "PRN", "AUX", "NUL"}.Contains(head) OrElse
               (head.Length = 4 AndAlso (head.StartsWith("COM") OrElse head.StartsWith("LPT")) AndAlso Char.IsDigit(head(3))) _
            Then cleaned &= "_"
            Return cleaned
        End Function

        ''' <summary>Saves an object into a fresh subfolder and returns the prefab file.</summary>
        Public Function Save(folder As String, name As String, node As SceneNode, world As Numerics.Matrix4x4) As String
            ' The folder is created when missing, but a blank folder name or a missing node throws
            ' before anything is written.
            If String.IsNullOrWhiteSpace(folder) Then Throw New ArgumentException("Choose a library folder.", NameOf(folder))
            If node Is Nothing Then Throw New ArgumentNullException(NameOf(node))
            System.IO.Directory.CreateDirectory(folder)

            ' Transform and texture changes below are made on this clone, never assigned to node
            ' itself.
            Dim copy As SceneNode = node.DeepClone(False)
            ' Matrix4x4 is a structure, so rooted is an independent copy; clearing its translation
            ' keeps rotation and scale but puts the saved object at the origin.
            Dim rooted As Numerics.Matrix4x4 = world
            rooted.Translation = Numerics.Vector3.Zero
            Dim transform As New TransformComponent With {.Pivot = copy.Transform.Pivot}
            Dim message As String = Nothing
            ' If the matrix cannot be taken as a transform (message receives the reason), the
            ' clone keeps its own transform with only its position zeroed.
            If transform.TrySetMatrix(rooted, message, True) Then
                copy.Transform = transform
            Else
                copy.Transform.Position = Numerics.Vector3.Zero
            End If

            ' The requested name gets a numeric suffix when already taken, so a second "Chair" is
            ' saved as "Chair 2".
            Dim destination As String = UniqueFolder(folder, name)
            ' Staging sits in the same library folder as the destination, so the final
            ' Directory.Move only renames it there.
            Dim staging As String = System.IO.Path.Combine(folder, "." & Guid.NewGuid().ToString("N") & ".tmp")
            System.IO.Directory.CreateDirectory(staging)
            Try
                ' Textures are copied first so the clone's map paths already read "textures/…"
                ' when the scene file is written; the shared dictionary copies a texture used by
                ' several nodes once.
                CopyTextures(copy, System.IO.Path.Combine(staging, TextureFolder), New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase))
                ScenePersistence.Save(System.IO.Path.Combine(staging, FileName), {copy}, Nothing, Nothing)
                ' Only a fully written staging folder is moved into place.
                System.IO.Directory.Move(staging, destination)
            Finally
                ' After a successful move staging no longer exists; after a failure the partial
                ' folder is removed and the exception propagates.
                If System.IO.Directory.Exists(staging) Then System.IO.Directory.Delete(staging, True)
            End Try

            Return System.IO.Path.Combine(destination, FileName)
        End Function

        ''' <summary>Loads a saved object as a free standing node.</summary>
        Public Function Load(prefabFile As String) As SceneNode
            ' Both a failed load and a prefab with no nodes surface as InvalidDataException.
            Dim result As ScenePersistence.SceneLoadResult = ScenePersistence.LoadWithResult(prefabFile)
            If Not result.Succeeded Then Throw New System.IO.InvalidDataException(result.Message)
            If result.Nodes.Count = 0 Then Throw New System.IO.InvalidDataException("The prefab holds nothing.")

            Dim root As SceneNode = result.Nodes(0)
            ' Several top-level nodes are gathered under a new root named after the item folder,
            ' so ".../Chair/prefab.pmprefab" gives a root called "Chair".
            If result.Nodes.Count > 1 Then
                root = New SceneNode(System.IO.Path.GetFileName(System.IO.Path.GetDirectoryName(System.IO.Path.GetFullPath(prefabFile))))
                For Each child As SceneNode In result.Nodes
                    root.Children.Add(child)
                Next
            End If

            ' Relative "textures/…" paths become absolute paths under the item folder before the
            ' tree is cloned and returned.
            ResolveTextures(root, System.IO.Path.GetDirectoryName(System.IO.Path.GetFullPath(prefabFile)))
            Return root.DeepClone(False)
        End Function

        ''' <summary>Renames a saved item. Objects and materials rename their folder, while characters rename their entry.</summary>
        Public Function Rename(prefabFile As String, name As String) As String
            ' PrefabFolder checks the path first, so a missing or unrecognised file throws
            ' FileNotFoundException before anything moves.
            Dim folder As String = PrefabFolder(prefabFile)
            ' Character items keep their folder; only the name stored in the file changes, and the
            ' same path comes back.
            If String.Equals(System.IO.Path.GetFileName(prefabFile), CharacterLibrary.FileName, StringComparison.OrdinalIgnoreCase) Then
                CharacterLibrary.SetName(prefabFile, name)
                Return prefabFile
            End If
            Dim parent As String = System.IO.Path.GetDirectoryName(folder)
            Dim destination As String = System.IO.Path.Combine(parent, SafeName(name))
            ' Same folder ignoring case: identical spelling needs nothing, while a case-only
            ' change such as "chair" to "Chair" passes through a dot-prefixed temporary name,
            ' since the file system may treat both spellings as one entry.
            If String.Equals(destination, folder, StringComparison.OrdinalIgnoreCase) Then
                If String.Equals(destination, folder, StringComparison.Ordinal) Then Return prefabFile
                Dim stage As String = System.IO.Path.Combine(parent, "." & Guid.NewGuid().ToString("N"))
                MoveBothOrNeither(folder, stage, stage, destination)
            Else
                ' A different name gets a free folder, so renaming to an existing "Lamp" gives
                ' "Lamp 2".
                destination = UniqueFolder(parent, name)
                System.IO.Directory.Move(folder, destination)
            End If
            ' The returned path keeps the original marker file name inside the renamed folder.
            Return System.IO.Path.Combine(destination, System.IO.Path.GetFileName(prefabFile))
        End Function

        ''' <summary>Moves the entire item folder to the Recycle Bin.</summary>
        Public Sub Delete(prefabFile As String)
            ' Sends the whole item folder, thumbnail and textures included, to the Recycle Bin
            ' through the Visual Basic FileSystem helper, showing dialogs only on errors.
            FileIO.FileSystem.DeleteDirectory(PrefabFolder(prefabFile), FileIO.UIOption.OnlyErrorDialogs, FileIO.RecycleOption.SendToRecycleBin)
        End Sub

        ''' <summary>Replaces the item thumbnail.</summary>
        Public Sub WriteThumbnail(prefabFile As String, png As Byte())
            Dim folder As String = PrefabFolder(prefabFile)
            Dim destination As String = System.IO.Path.Combine(folder, ThumbnailName)
            ' The picture is written to a temporary file first and then moved over thumbnail.png
            ' with overwrite, so the old picture is replaced only after the new bytes are fully
            ' written.
            Dim staging As String = System.IO.Path.Combine(folder, "." & Guid.NewGuid().ToString("N") & ".tmp")
            System.IO.File.WriteAllBytes(staging, png)
            System.IO.File.Move(staging, destination, True)
        End Sub

        ''' <summary>
        ''' Accepts only an existing file whose name matches one of the three marker names in any
        ''' case, and returns its folder, which is the item folder for every kind.
        ''' </summary>
        Friend Function PrefabFolder(prefabFile As String) As String
            Dim file As String = System.IO.Path.GetFullPath(prefabFile)
            If Not {FileName, MaterialFileName, CharacterLibrary.FileName}.Any(Function(kind) String.Equals(System.IO.Path.GetFileName(file), kind, StringComparison.OrdinalIgnoreCase)) OrElse Not System.IO.File.Exists(file) Then
                Throw New System.IO.FileNotFoundException("That asset is no longer in the library.", prefabFile)
            End If
            Return System.IO.Path.GetDirectoryName(file)
        End Function

        ''' <summary>
        ''' Tries the safe name, then appends " 2", " 3" and so on until neither a folder nor a file
        ''' has that name; with "Lamp" and "Lamp 2" present it returns "Lamp 3".
        ''' </summary>
        Friend Function UniqueFolder(parent As String, name As String) As String
            Dim safe As String = SafeName(name)
            Dim path As String = System.IO.Path.Combine(parent, safe)
            Dim number As Integer = 2
            While System.IO.Directory.Exists(path) OrElse System.IO.File.Exists(path)
                path = System.IO.Path.Combine(parent, safe & " " & number)
                number += 1
            End While
            Return path
        End Function

        ''' <summary>
        ''' Makes two folder moves in turn. If the second fails, the first is undone before the
        ''' error goes on, so no item is left under a temporary name.
        ''' </summary>
        Friend Sub MoveBothOrNeither(first As String, firstTarget As String, second As String, secondTarget As String)
            System.IO.Directory.Move(first, firstTarget)
            Try
                System.IO.Directory.Move(second, secondTarget)
            Catch
                ' The rollback moves firstTarget back to first, and Throw alone rethrows the
                ' original exception; if the rollback move itself fails, its exception propagates
                ' instead.
                System.IO.Directory.Move(firstTarget, first)
                Throw
            End Try
        End Sub

        ''' <summary>
        ''' Walks the tree depth first and replaces each material that has maps; one dictionary is
        ''' shared across the whole tree.
        ''' </summary>
        Private Sub CopyTextures(node As SceneNode, folder As String, copied As Dictionary(Of String, String))
            If node.Material.HasMaps Then node.Material = CopyMaterialTextures(node.Material, folder, copied)
            For Each child As SceneNode In node.Children
                CopyTextures(child, folder, copied)
            Next
        End Sub

        Friend Function CopyMaterialTextures(material As SurfaceMaterial, folder As String, copied As Dictionary(Of String, String)) As SurfaceMaterial
            ' Slots 0 through 6 are each read by converting the number to TextureSlot.
            For slot As Integer = 0 To 6
                Dim path As String = material.Map(CType(slot, TextureSlot))
                ' Only rooted paths to existing files are copied; empty, relative or missing paths
                ' stay unchanged in the material.
                If String.IsNullOrEmpty(path) OrElse Not System.IO.Path.IsPathRooted(path) OrElse Not System.IO.File.Exists(path) Then Continue For
                Dim source As String = System.IO.Path.GetFullPath(path)
                Dim saved As String = Nothing
                ' Keyed by full source path, case-insensitively, so a file used in several slots
                ' or nodes is copied once and every reference shares its saved name.
                If Not copied.TryGetValue(source, saved) Then
                    ' The texture folder is created only once a texture is actually copied.
                    System.IO.Directory.CreateDirectory(folder)
                    Dim file As String = System.IO.Path.GetFileName(source)
                    Dim stem As String = System.IO.Path.GetFileNameWithoutExtension(source)
                    Dim suffix As String = System.IO.Path.GetExtension(source)
                    Dim number As Integer = 2
                    ' Name clashes from different source folders get a counter before the
                    ' extension, so a second "wood.png" becomes "wood 2.png".
                    While System.IO.File.Exists(System.IO.Path.Combine(folder, file))
                        file = stem & " " & number & suffix
                        number += 1
                    End While
                    System.IO.File.Copy(source, System.IO.Path.Combine(folder, file))
                    ' Stored with a forward slash, relative to the item folder;
                    ' ResolveMaterialTextures joins it with that folder on load.
                    saved = "textures/" & file
                    copied.Add(source, saved)
                End If
                ' WithMap's result is assigned back to material, so each slot's change builds on
                ' the earlier ones.
                material = material.WithMap(CType(slot, TextureSlot), saved)
            Next
            Return material
        End Function

        ''' <summary>
        ''' Mirrors CopyTextures: depth first, rewriting only materials that have maps.
        ''' </summary>
        Private Sub ResolveTextures(node As SceneNode, folder As String)
            If node.Material.HasMaps Then node.Material = ResolveMaterialTextures(node.Material, folder)
            For Each child As SceneNode In node.Children
                ResolveTextures(child, folder)
            Next
        End Sub

        Friend Function ResolveMaterialTextures(material As SurfaceMaterial, folder As String) As SurfaceMaterial
            For slot As Integer = 0 To 6
                Dim path As String = material.Map(CType(slot, TextureSlot))
                ' Only non-empty relative paths change; "textures/wood.png" becomes the full path
                ' of that file inside the item folder, while rooted paths are kept.
                If Not String.IsNullOrEmpty(path) AndAlso Not System.IO.Path.IsPathRooted(path) Then material = material.WithMap(CType(slot, TextureSlot), System.IO.Path.GetFullPath(System.IO.Path.Combine(folder, path)))
            Next
            Return material
        End Function

        ''' <summary>Saves a material into the prefab library, beside its texture copies.</summary>
        Public Function SaveMaterial(folder As String, name As String, material As SurfaceMaterial, Optional replaceFile As String = Nothing) As String
            ' The material is validated before any folder is touched, and a validation message
            ' becomes an ArgumentException.
            If material Is Nothing Then Throw New ArgumentNullException(NameOf(material))
            Dim validation As String = material.ValidationError()
            If validation IsNot Nothing Then Throw New ArgumentException(validation, NameOf(material))

            ' When replaceFile is given, the folder and name arguments are not used: the item is
            ' rebuilt in place, staged in the parent of its own folder.
            Dim replacing As Boolean = Not String.IsNullOrEmpty(replaceFile)
            Dim destination As String
            If replacing Then
                destination = PrefabFolder(replaceFile)
                folder = System.IO.Path.GetDirectoryName(destination)
            Else
                If String.IsNullOrWhiteSpace(folder) Then Throw New ArgumentException("Choose a library folder.", NameOf(folder))
                System.IO.Directory.CreateDirectory(folder)
                destination = UniqueFolder(folder, name)
            End If

            Dim staging As String = System.IO.Path.Combine(folder, "." & Guid.NewGuid().ToString("N") & ".tmp")
            System.IO.Directory.CreateDirectory(staging)
            Try
                ' Textures are copied into staging and map paths rewritten before serialisation.
                Dim copy As SurfaceMaterial = CopyMaterialTextures(material, System.IO.Path.Combine(staging, TextureFolder), New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase))
                ' The file records MaterialVersion, which LoadMaterial checks on reading.
                Dim file As New MaterialFile With {.Version = MaterialVersion, .Material = ScenePersistence.ToMaterialDto(copy)}
                Dim json As String = Newtonsoft.Json.JsonConvert.SerializeObject(file, Newtonsoft.Json.Formatting.Indented)
                ' Written as UTF-8 without a byte order mark.
                System.IO.File.WriteAllText(System.IO.Path.Combine(staging, MaterialFileName), json, New Text.UTF8Encoding(False))

                If replacing Then
                    ' The existing thumbnail is copied into staging, so a replaced material keeps
                    ' its picture.
                    Dim previous As String = System.IO.Path.Combine(destination, ThumbnailName)
                    If System.IO.File.Exists(previous) Then System.IO.File.Copy(previous, System.IO.Path.Combine(staging, ThumbnailName))
                    ' The old folder moves to a dot-prefixed .old name and staging takes its
                    ' place; if the second move fails, the first is undone and the original item
                    ' stays.
                    Dim old As String = System.IO.Path.Combine(folder, "." & Guid.NewGuid().ToString("N") & ".old")
                    MoveBothOrNeither(destination, old, staging, destination)
                    ' The previous content is deleted only after the new folder is in place.
                    System.IO.Directory.Delete(old, True)
                Else
                    System.IO.Directory.Move(staging, destination)
                End If
            Finally
                ' After either move staging no longer exists; after a failure the partial folder
                ' is removed.
                If System.IO.Directory.Exists(staging) Then System.IO.Directory.Delete(staging, True)
            End Try

            Return System.IO.Path.Combine(destination, MaterialFileName)
        End Function

        ''' <summary>Loads a saved material and resolves its texture paths beside the file.</summary>
        Public Function LoadMaterial(materialFile As String) As SurfaceMaterial
            Dim info As New System.IO.FileInfo(materialFile)
            If Not info.Exists Then Throw New System.IO.FileNotFoundException("That material is no longer in the library.", materialFile)
            ' Files over MaximumMaterialBytes, which is 1,048,576 bytes, are refused before any
            ' reading.
            If info.Length > MaximumMaterialBytes Then Throw New System.IO.InvalidDataException("The material file is too large.")

            Dim document As MaterialFile
            Try
                ' JSON parse errors are rewrapped as InvalidDataException carrying the parser's
                ' message.
                document = Newtonsoft.Json.JsonConvert.DeserializeObject(Of MaterialFile)(System.IO.File.ReadAllText(materialFile))
            Catch ex As Newtonsoft.Json.JsonException
                Throw New System.IO.InvalidDataException("The material file cannot be read: " & ex.Message, ex)
            End Try
            ' A document of just "null" deserialises to Nothing and is rejected, as is a document
            ' without material data.
            If document Is Nothing OrElse document.Material Is Nothing Then Throw New System.IO.InvalidDataException("The material file holds no material.")
            ' Versions from 1 up to MaterialVersion pass; with MaterialVersion at 1, versions 0
            ' and 2 both throw.
            If document.Version < 1 OrElse document.Version > MaterialVersion Then
                Throw New System.IO.InvalidDataException($"Unsupported material version {document.Version}.")
            End If

            ' Relative map paths are resolved against the folder that holds the material file.
            Return ResolveMaterialTextures(document.Material.ToMaterial(), System.IO.Path.GetDirectoryName(System.IO.Path.GetFullPath(materialFile)))
        End Function

        ''' <summary>
        ''' Shape of the material JSON: a version number plus the material data; SaveMaterial writes
        ''' it and LoadMaterial reads it back.
        ''' </summary>
        Private NotInheritable Class MaterialFile
            Public Property Version As Integer
            Public Property Material As ScenePersistence.MaterialDto
        End Class

    End Module

End Namespace
