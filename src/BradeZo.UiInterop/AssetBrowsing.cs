/*
 * Immutable records describing browsable assets: each list pairs two folder paths with its asset
 * entries.
 */
using System.Collections.Generic;

namespace BradeZo.UiInterop;

/// <summary>
/// IsMaterial and IsCharacter default to false when callers omit them.
/// </summary>
public sealed record EditorAsset(
    string Path,
    string Name,
    bool InProject,
    string Thumbnail,
    long ThumbnailStamp,
    bool IsMaterial = false,
    bool IsCharacter = false);

public sealed record EditorAssetList(
    string UserFolder,
    string ProjectFolder,
    IReadOnlyList<EditorAsset> Items);
