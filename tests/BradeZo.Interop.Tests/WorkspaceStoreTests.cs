/*
 * Checks that a workspace layout captured from an editor viewport survives a save and load through
 * a JSON file and can be applied back, and that a damaged file yields the default layout plus a
 * diagnostic. Each test instance gets its own temporary folder, removed in Dispose.
 */
using BradeZo.UiInterop;
using Xunit;

namespace BradeZo.Interop.Tests;

public sealed class WorkspaceStoreTests : IDisposable
{
    private readonly string _folder = Directory.CreateTempSubdirectory("bradezo-workspace").FullName;

    public void Dispose() => Directory.Delete(_folder, true);

    [Fact]
    public void Job18_WorkspaceSaveThenLoadGivesTheSameLayoutBack()
    {
        var viewport = new EditorViewport { SceneWidth = 300f, ShowInspector = false, Lighting = 4, Snap = true, SnapAngle = 45f, AssetFolder = "parts" };
        // The "editor" subfolder does not exist yet, so this passes only if Save creates it.
        var store = new EditorWorkspaceStore(Path.Combine(_folder, "editor", "workspace.json"));

        store.Save(EditorWorkspaceLayout.Capture(viewport));
        var loaded = store.Load(out var diagnostic);

        Assert.Null(diagnostic);
        Assert.Equal(EditorWorkspaceLayout.Capture(viewport), loaded);
        var restored = new EditorViewport();
        loaded.Apply(restored);
        // SnapAngle is checked only through the layout comparison above.
        Assert.Equal((300f, false, 4, true, "parts"), (restored.SceneWidth, restored.ShowInspector, restored.Lighting, restored.Snap, restored.AssetFolder));
    }

    [Theory]
    [InlineData("{ \"Version\": 1, \"SceneWidth\": ")]
    [InlineData("{ \"Version\": 1, \"SceneWidth\": 9000, \"InspectorWidth\": 320, \"ShowScene\": true, \"ShowInspector\": true }")]
    public void Job18_ADamagedWorkspaceFileIsReportedAndGivesTheDefaults(string content)
    {
        var path = Path.Combine(_folder, "workspace.json");
        File.WriteAllText(path, content);

        var loaded = new EditorWorkspaceStore(path).Load(out var diagnostic);

        Assert.StartsWith("Workspace defaults restored: ", diagnostic);
        Assert.Equal(new EditorWorkspaceLayout(), loaded);
    }
}
