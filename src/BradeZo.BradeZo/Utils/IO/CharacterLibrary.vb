' Saves, loads and renames characters kept as folders in a library, each holding a JSON character
' file plus copies of the model, animation files and material textures it names. Save checks the
' CharacterAsset, copies every referenced file into a hidden staging folder beside the target, and
' writes the JSON there. It then moves the staging folder into place, or swaps it with the
' existing folder when replacing. Load, ReadName and SetName all go through Read, which checks
' size, JSON and version; Load turns the stored relative paths back into full paths against the
' character's folder. CopyModel records each source it copies in a dictionary shared across one
' save, so a file named twice is copied once.
Imports System.IO
Imports System.Text
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports BradeZo.BradeZo.Core.Scene.SceneGraph

Namespace Utils.IO

    ''' <summary>
    ''' A finished character: one model and its animation clips, with its materials and
    ''' smoothing angle.
    ''' </summary>
    Public NotInheritable Class CharacterAsset
        ''' <summary>
        ''' Null arguments become an empty string or an empty array, and the sequences are copied
        ''' into new arrays with ToArray.
        ''' </summary>
        Public Sub New(name As String, model As String,
                       clips As IEnumerable(Of AnimationClip),
                       materials As IEnumerable(Of SurfaceMaterial), smoothAngle As Single)
            Me.Name = If(name, "")
            Me.Model = If(model, "")
            Me.Clips = If(clips, Array.Empty(Of AnimationClip)()).ToArray
            Me.Materials = If(materials, Array.Empty(Of SurfaceMaterial)()).ToArray
            Me.SmoothAngle = smoothAngle
        End Sub

        Public ReadOnly Property Name As String
        Public ReadOnly Property Model As String
        Public ReadOnly Property Clips As AnimationClip()

        ''' <summary>The smoothing angle, 0 to 180 degrees.</summary>
        Public ReadOnly Property SmoothAngle As Single

        Public ReadOnly Property Materials As SurfaceMaterial()
    End Class

    ''' <summary>
    ''' The character library: the finished characters. A character is a folder in the
    ''' library holding the character.pmcharacter that lists its name, model, animations and
    ''' materials, together with copies of the files those name.
    ''' </summary>
    Public Module CharacterLibrary

        ''' <summary>
        ''' Name of the JSON file inside each character folder; Save returns a path ending in it,
        ''' and Load, ReadName and SetName take such a path.
        ''' </summary>
        Public Const FileName As String = "character.pmcharacter"
        ''' <summary>
        ''' Written into every saved file; Read rejects any version below 1 or above this one.
        ''' </summary>
        Private Const CurrentVersion As Integer = 1

        ''' <summary>
        ''' A 4 MiB cap that Read checks before parsing anything.
        ''' </summary>
        Private Const MaximumBytes As Long = 4 * 1024 * 1024
        ''' <summary>
        ''' Longer names are cut to this length rather than rejected, in both Save and SetName.
        ''' </summary>
        Private Const MaximumNameLength As Integer = 80

        ''' <summary>Saves (or replaces) a character in the library folder.</summary>
        Public Function Save(folder As String, character As CharacterAsset,
                             Optional replaceFile As String = Nothing) As String
            If character Is Nothing Then Throw New ArgumentNullException(NameOf(character))

            ' The name is trimmed, so a whitespace-only name is rejected, and a 100-character name
            ' is saved as its first 80 characters.
            Dim label = (If(character.Name, "")).Trim()
            If label.Length = 0 Then Throw New ArgumentException("A character needs a name.", NameOf(character))
            If label.Length > MaximumNameLength Then label = label.Substring(0, MaximumNameLength)

            ' The model must exist on disk now because it is copied below.
            If String.IsNullOrWhiteSpace(character.Model) OrElse Not File.Exists(character.Model) Then
                Throw New FileNotFoundException("The character's model file was not found.", character.Model)
            End If
            ' Single.IsFinite rejects NaN and both infinities; 0 and 180 themselves are accepted.
            If Not Single.IsFinite(character.SmoothAngle) OrElse
               character.SmoothAngle < 0 OrElse character.SmoothAngle > 180 Then
                Throw New ArgumentOutOfRangeException(NameOf(character), "Smoothing is 0 to 180 degrees.")
            End If
            ' Clip names become folder names through SafeName, so each clip needs one.
            For Each clip In character.Clips
                If String.IsNullOrWhiteSpace(clip.Name) Then
                    Throw New ArgumentException("Every animation needs a name.", NameOf(character))
                End If
            Next
            ' Null materials pass the checks and are later saved as null entries.
            For Each material In character.Materials
                Dim problem = material?.ValidationError()
                If problem IsNot Nothing Then Throw New ArgumentException(problem, NameOf(character))
            Next

            ' When replacing, the target folder comes from the existing character file, and folder
            ' is reset to its parent so the staging folder lands beside it.
            Dim replacing = Not String.IsNullOrEmpty(replaceFile)
            Dim finalFolder As String
            If replacing Then
                finalFolder = PrefabLibrary.PrefabFolder(replaceFile)
                folder = Path.GetDirectoryName(finalFolder)
            Else
                If String.IsNullOrWhiteSpace(folder) Then Throw New ArgumentException("Choose a library folder.", NameOf(folder))
                Directory.CreateDirectory(folder)
                ' A new character gets a fresh folder under the library, named from the label.
                finalFolder = PrefabLibrary.UniqueFolder(folder, label)
            End If

            ' The dot-prefixed GUID name keeps each staging folder distinct, and it sits in the
            ' same parent as the final folder so the final move stays within one directory.
            Dim stagingFolder = Path.Combine(folder, "." & Guid.NewGuid().ToString("N") & ".tmp")
            Directory.CreateDirectory(stagingFolder)
            Try
                ' Maps each source's full path, ignoring case, to the staging-relative path of its
                ' copy.
                Dim CopiedPaths As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                ' Set only when replacing, so for a new character IsInLibrary is false for every
                ' file.
                Dim LibraryFolder = If(replacing, finalFolder, Nothing)
                Dim IsInLibrary = Function(file As String) LibraryFolder IsNot Nothing AndAlso
                    Path.GetFullPath(file).StartsWith(LibraryFolder & Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase)

                ' Files already inside the character's folder are copied in the first pass so they
                ' keep their relative places; outside files come second and take whatever
                ' subfolder is free. Replacing Hero with a model at Hero\model\hero.fbx and a new
                ' outside clip Run: the first pass puts hero.fbx in staging\model, and the second
                ' puts Run in staging\animations\Run, or in "animations\Run 2" if that folder is
                ' taken.
                For Each inLibraryPass In {True, False}
                    If IsInLibrary(character.Model) = inLibraryPass Then
                        ' Only the model is copied with withTextures set.
                        CopyModel(character.Model, stagingFolder, "model", CopiedPaths, True, LibraryFolder)
                    End If
                    For Each clip In character.Clips
                        If IsInLibrary(clip.Source) = inLibraryPass Then
                            CopyModel(clip.Source, stagingFolder,
                                      Path.Combine("animations", PrefabLibrary.SafeName(clip.Name)),
                                      CopiedPaths, False, LibraryFolder)
                        End If
                    Next
                Next

                ' The lookups use the same full-path key as CopyModel, and the two passes cover
                ' the model and every clip, so each key has an entry.
                Dim saved As New CharacterFile With {
                    .Version = CurrentVersion,
                    .Name = label,
                    .SmoothAngle = character.SmoothAngle,
                    .Model = CopiedPaths(Path.GetFullPath(character.Model)),
                    .Clips = (From clip In character.Clips Select New ScenePersistence.ClipDto With {.Name = clip.Name, .Source = CopiedPaths(Path.GetFullPath(clip.Source))}).ToList(),
                    .Materials = New List(Of ScenePersistence.MaterialDto)()
                }
                ' A material's texture files are copied into the character's own textures
                ' folder, once each.
                Dim copiedTextures As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                For Each material In character.Materials
                    saved.Materials.Add(If(material Is Nothing, Nothing,
                                           ScenePersistence.ToMaterialDto(
                                               PrefabLibrary.CopyMaterialTextures(material,
                                                                                  Path.Combine(stagingFolder, "textures"),
                                                                                  copiedTextures))))
                Next
                ' Written as indented UTF-8 without a byte-order mark.
                Dim text = JsonConvert.SerializeObject(saved, Formatting.Indented)
                File.WriteAllText(Path.Combine(stagingFolder, FileName), text, New UTF8Encoding(False))

                If replacing Then
                    ' The staging folder starts without a thumbnail, so the old one is carried
                    ' over.
                    Dim thumbnailSource = Path.Combine(finalFolder, PrefabLibrary.ThumbnailName)
                    If File.Exists(thumbnailSource) Then File.Copy(thumbnailSource, Path.Combine(stagingFolder, PrefabLibrary.ThumbnailName))
                    Dim oldfolder = Path.Combine(folder, "." & Guid.NewGuid().ToString("N") & ".old")
                    ' The old folder is moved to a hidden .old name and the staging folder takes
                    ' the final name; the old copy is deleted only after that call returns.
                    PrefabLibrary.MoveBothOrNeither(finalFolder, oldfolder, stagingFolder, finalFolder)
                    Directory.Delete(oldfolder, True)
                Else
                    Directory.Move(stagingFolder, finalFolder)
                End If
            Finally
                ' After a successful move the staging folder is gone; if any step threw, it is
                ' deleted here.
                If Directory.Exists(stagingFolder) Then Directory.Delete(stagingFolder, True)
            End Try

            Return Path.Combine(finalFolder, FileName)
        End Function

        ''' <summary>Resolves a character's stored paths and loads it.</summary>
        Public Function Load(characterFile As String) As CharacterAsset
            Dim saved = Read(characterFile)
            Dim BaseFolder = Path.GetDirectoryName(Path.GetFullPath(characterFile))
            ' A rooted path is used as it stands; a relative one is joined to the character's
            ' folder, so "animations/Run/run.fbx" becomes <folder>\animations\Run\run.fbx. A blank
            ' path throws.
            Dim PathResolver = Function(relative As String) As String
                                   If String.IsNullOrWhiteSpace(relative) Then Throw New InvalidDataException("The character file names a file without a path.")
                                   Return If(Path.IsPathRooted(relative), relative, Path.GetFullPath(Path.Combine(BaseFolder, relative)))
                               End Function

            ' Null clip entries are dropped, and a clip with a blank name is called "Clip".
            Dim clips = (If(saved.Clips, New List(Of ScenePersistence.ClipDto)())).
                Where(Function(clip) clip IsNot Nothing).
                Select(Function(clip) New AnimationClip(If(String.IsNullOrWhiteSpace(clip.Name), "Clip", clip.Name), PathResolver(clip.Source))).ToArray()

            ' Null material entries stay null; texture paths are resolved against the character's
            ' folder.
            Dim materials = (From dto As ScenePersistence.MaterialDto In If(saved.Materials, New List(Of ScenePersistence.MaterialDto)())
                             Select If(dto Is Nothing, Nothing, PrefabLibrary.ResolveMaterialTextures(dto.ToMaterial(), BaseFolder))).ToArray()
            ' Unlike Save, which throws, Load clamps out-of-range angles: 200 becomes 180 and NaN
            ' becomes 0.
            Dim smoothAngle = If(Single.IsFinite(saved.SmoothAngle),
                                 Math.Clamp(saved.SmoothAngle, 0.0F, 180.0F), 0.0F)
            Return New CharacterAsset(NameIn(saved, characterFile), PathResolver(saved.Model),
                                      clips, materials, smoothAngle)
        End Function

        ''' <summary>The tile name for a character folder: its label, else its folder name.</summary>
        Public Function ReadName(characterFile As String) As String
            ' The caught failures fall back to the folder name, so a damaged character still gets
            ' a tile; any other exception propagates.
            Try
                Return NameIn(Read(characterFile), characterFile)
            Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is InvalidDataException OrElse TypeOf ex Is UnauthorizedAccessException
                Return FolderName(characterFile)
            End Try
        End Function

        ''' <summary>
        ''' Re-labels a character without touching its model or its animations. The name
        ''' lives inside character.pmcharacter, so only that one file is rewritten and the
        ''' folder is left alone.
        ''' </summary>
        Public Sub SetName(characterFile As String, name As String)
            ' Follows the same trimming and length rules as Save.
            Dim label = (If(name, "")).Trim()
            If label.Length = 0 Then Throw New ArgumentException("A character needs a name.", NameOf(name))
            If label.Length > MaximumNameLength Then label = label.Substring(0, MaximumNameLength)

            ' Only the properties declared on CharacterFile are written back.
            Dim saved = Read(characterFile)
            saved.Name = label
            ' The new text goes to a temporary file in the same folder first, and File.Move with
            ' overwrite then replaces the character file with it.
            Dim stagingFile = Path.Combine(Path.GetDirectoryName(Path.GetFullPath(characterFile)),
                                           "." & Guid.NewGuid().ToString("N") & ".tmp")
            Dim text = JsonConvert.SerializeObject(saved, Formatting.Indented)
            File.WriteAllText(stagingFile, text, New UTF8Encoding(False))
            File.Move(stagingFile, characterFile, True)
        End Sub

        Private Function NameIn(saved As CharacterFile, characterFile As String) As String
            ' A blank stored name falls back to the folder name.
            Return If(String.IsNullOrWhiteSpace(saved.Name), FolderName(characterFile), saved.Name)
        End Function

        Private Function FolderName(characterFile As String) As String
            ' For C:\Lib\Hero\character.pmcharacter this returns "Hero".
            Return Path.GetFileName(Path.GetDirectoryName(Path.GetFullPath(characterFile)))
        End Function

        Private Function Read(characterFile As String) As CharacterFile
            Dim info As New FileInfo(characterFile)
            If Not info.Exists Then Throw New FileNotFoundException("That character is no longer in the library.", characterFile)
            ' The size is checked before the file is read into memory.
            If info.Length > MaximumBytes Then Throw New InvalidDataException("The character file is too large.")

            Dim saved As CharacterFile
            Try
                saved = JsonConvert.DeserializeObject(Of CharacterFile)(File.ReadAllText(characterFile))
            Catch ex As JsonException
                ' Malformed JSON is rethrown as InvalidDataException, which ReadName catches.
                Throw New InvalidDataException("The character file cannot be read: " & ex.Message, ex)
            End Try
            ' A file holding just null deserializes to Nothing and is rejected here, as is one
            ' without a model.
            If saved Is Nothing OrElse String.IsNullOrWhiteSpace(saved.Model) Then Throw New InvalidDataException("The character file names no model.")
            If saved.Version < 1 OrElse saved.Version > CurrentVersion Then Throw New InvalidDataException($"Unsupported character version {saved.Version}.")
            Return saved
        End Function

        ''' <summary>
        ''' Copies a model or animation file, and the files it names, into the staging folder
        ''' and returns the copy's path relative to the staging folder.
        ''' </summary>
        Private Function CopyModel(source As String, staging As String, subfolder As String,
                                   copied As Dictionary(Of String, String), withTextures As Boolean,
                                   libraryFolder As String) As String
            Dim sourcePath = Path.GetFullPath(source)
            Dim existing As String = Nothing
            ' A source copied earlier in this save returns its earlier path and is not copied
            ' again.
            If copied.TryGetValue(sourcePath, existing) Then Return existing
            If Not File.Exists(sourcePath) Then Throw New FileNotFoundException($"'{Path.GetFileName(sourcePath)}' was not found.", sourcePath)

            ' A file already in the library keeps its place relative to the character's
            ' folder; anything outside the library goes to a folder of its own.
            Dim destination As String
            ' A source at ...\Hero\animations\Run\run.fbx with libraryFolder = ...\Hero is copied into
            ' staging\animations\Run. Outside files use the subfolder, then "subfolder 2",
            ' "subfolder 3" and so on if it is taken.
            If libraryFolder IsNot Nothing AndAlso sourcePath.StartsWith(libraryFolder & Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase) Then
                ' An in-library file keeps its folder relative to the character folder.
                destination = Path.Combine(staging, Path.GetDirectoryName(Path.GetRelativePath(libraryFolder, sourcePath)))
            Else
                destination = Path.Combine(staging, subfolder)
                Dim copy = 2
                While Directory.Exists(destination)
                    destination = Path.Combine(staging, subfolder & " " & copy)
                    copy += 1
                End While
            End If
            Directory.CreateDirectory(destination)

            Dim sourceFolder = Path.GetDirectoryName(sourcePath)
            ' A name clash throws instead of overwriting the copy already placed there.
            If File.Exists(Path.Combine(destination, Path.GetFileName(sourcePath))) Then
                Throw New IOException($"Two of the character's files are both called '{Path.GetFileName(sourcePath)}'.")
            End If
            File.Copy(sourcePath, Path.Combine(destination, Path.GetFileName(sourcePath)))

            ' A separate GLTF carries its geometry and textures beside it; gather those too.
            If String.Equals(Path.GetExtension(sourcePath), ".gltf", StringComparison.OrdinalIgnoreCase) Then
                For Each name In GltfFiles(sourcePath)
                    ' URIs are unescaped and their slashes converted, so "mesh%20a.bin" becomes
                    ' "mesh a.bin".
                    Dim relative = Uri.UnescapeDataString(name).Replace("/"c, Path.DirectorySeparatorChar)
                    ' Rooted paths and paths with a ".." segment are skipped, so every copy stays
                    ' under the destination.
                    If Path.IsPathRooted(relative) OrElse relative.Split(Path.DirectorySeparatorChar).Contains("..") Then Continue For
                    Dim found = Path.Combine(sourceFolder, relative)
                    Dim placed = Path.Combine(destination, relative)
                    ' Missing files are skipped, and files already placed are not overwritten.
                    If File.Exists(found) AndAlso Not File.Exists(placed) Then
                        Directory.CreateDirectory(Path.GetDirectoryName(placed))
                        File.Copy(found, placed)
                    End If
                Next
            End If

            ' Only a model brings its textures; those in the import texture folder stay there.
            If withTextures Then
                Dim imported = MeshAsset.Load(sourcePath)
                Dim importedFolder = MeshAsset.TextureFolder
                For Each texture In imported.Imported.Textures
                    If String.IsNullOrEmpty(texture.File) OrElse Not File.Exists(texture.File) Then Continue For
                    Dim texturePath = Path.GetFullPath(texture.File)
                    If texturePath.StartsWith(importedFolder, StringComparison.OrdinalIgnoreCase) Then Continue For
                    ' Textures land flat beside the model under their file name alone; when two
                    ' share a name, only the first is copied.
                    Dim textureCopy = Path.Combine(destination, Path.GetFileName(texturePath))
                    If Not File.Exists(textureCopy) Then File.Copy(texturePath, textureCopy)
                Next
            End If

            ' A forward-slash path relative to the staging folder, such as
            ' "animations/Run/run.fbx", goes into the JSON and Load later resolves it against the
            ' character's folder.
            Dim relativeAgain = Path.GetRelativePath(staging, Path.Combine(destination, Path.GetFileName(sourcePath))).Replace(Path.DirectorySeparatorChar, "/"c)
            copied(sourcePath) = relativeAgain
            Return relativeAgain
        End Function

        ''' <summary>
        ''' Collects the uri of each buffer and image, skipping embedded data: URIs; if the JSON
        ''' cannot be parsed it returns whatever was gathered before the error.
        ''' </summary>
        Private Function GltfFiles(gltfPath As String) As List(Of String)
            Dim found As New List(Of String)()
            Try
                Dim json = JObject.Parse(File.ReadAllText(gltfPath))
                For Each element In {"buffers", "images"}
                    Dim entries = TryCast(json(element), JArray)
                    If entries Is Nothing Then Continue For
                    For Each entry In entries
                        Dim uri = entry.Value(Of String)("uri")
                        If Not String.IsNullOrWhiteSpace(uri) AndAlso Not uri.StartsWith("data:", StringComparison.OrdinalIgnoreCase) Then found.Add(uri)
                    Next
                Next
            Catch ex As JsonException
            End Try
            Return found
        End Function

        ''' <summary>
        ''' The JSON shape of the character file; Json.NET writes and reads these property names as
        ''' its keys.
        ''' </summary>
        Private NotInheritable Class CharacterFile
            Public Property Version As Integer
            Public Property Name As String
            Public Property Model As String
            Public Property Clips As List(Of ScenePersistence.ClipDto)
            Public Property Materials As List(Of ScenePersistence.MaterialDto)
            Public Property SmoothAngle As Single
        End Class

    End Module
End Namespace
