/*
 * Reads and writes one workspace layout as JSON at a fixed full path. Load never throws for file,
 * access, JSON or validation failures: it returns a default layout and, except when the file or
 * its directory is missing, sets a diagnostic message. Save validates first, writes to a uniquely
 * named temporary file in the same directory and then moves it over the target, so the target is
 * replaced only after a complete write.
 */
using System;
using System.IO;
using System.Text.Json;

namespace BradeZo.UiInterop;

public sealed class EditorWorkspaceStore
{
    /// <summary>
    /// Checked against the stream length before parsing, so an oversized file is rejected without
    /// being read.
    /// </summary>
    const long MaximumBytes = 4096;

    public EditorWorkspaceStore(string path)
    {
        // The path is resolved once here, so later changes to the working directory do not move
        // the file.
        FilePath = Path.GetFullPath(path);
    }

    public string FilePath { get; }

    // A corrupt or incompatible workspace cannot prevent stage/edit startup.
    public EditorWorkspaceLayout Load(out string? diagnostic)
    {
        diagnostic = null;
        try
        {
            using var stream = new FileStream(
                FilePath, FileMode.Open, FileAccess.Read, FileShare.Read);
            if (stream.Length > MaximumBytes)
            {
                throw new InvalidDataException(
                    "The workspace file exceeds the size limit.");
            }
            // The layout is a flat object, so a small nesting limit is enough.
            var options = new JsonSerializerOptions { MaxDepth = 4 };
            var layout = JsonSerializer.Deserialize<EditorWorkspaceLayout>(
                stream, options);
            if (layout is null)
            {
                throw new InvalidDataException("The workspace file is empty.");
            }
            layout.Validate();
            return layout;
        }
        catch (FileNotFoundException)
        {
            return new EditorWorkspaceLayout();
        }
        catch (DirectoryNotFoundException)
        {
            return new EditorWorkspaceLayout();
        }
        catch (Exception ex) when (ex is IOException or UnauthorizedAccessException
            or JsonException or InvalidDataException)
        {
            diagnostic = "Workspace defaults restored: " + ex.Message;
            return new EditorWorkspaceLayout();
        }
    }

    public void Save(EditorWorkspaceLayout layout)
    {
        // Validation comes before any disk access, so an invalid layout creates no files.
        layout.Validate();
        string directory = Path.GetDirectoryName(FilePath)!;
        Directory.CreateDirectory(directory);
        string temporary = Path.Combine(directory,
            ".workspace-" + Guid.NewGuid().ToString("N") + ".tmp");
        try
        {
            using (var stream = new FileStream(
                temporary, FileMode.CreateNew, FileAccess.Write,
                FileShare.None))
            {
                JsonSerializer.Serialize(stream, layout);
                // Flushes through to disk before the move replaces the existing file.
                stream.Flush(true);
            }
            File.Move(temporary, FilePath, true);
        }
        finally
        {
            // After a successful move the temporary file is gone and the delete does nothing.
            // After a failure it removes the leftover file, while the original exception still
            // reaches the caller.
            try { File.Delete(temporary); }
            catch (IOException) { }
            catch (UnauthorizedAccessException) { }
        }
    }
}
