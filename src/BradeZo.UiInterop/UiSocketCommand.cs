/*
 * Gives each UI socket command a uint code, covering node editing, selection, preview, project and
 * license replacement, performance samples, material editing and history, material library
 * management and profile documents.
 */
namespace BradeZo.UiInterop;

/// <summary>
/// Every member has an explicit value, so the codes and not the declaration order identify a
/// command. The values 16, 23 and 24 are unassigned, and no member equals 0, so
/// default(UiSocketCommand) names no command.
/// </summary>
public enum UiSocketCommand : uint
{
    Ping = 1,
    CreateNode = 2,
    RenameNode = 3,
    ReparentNode = 4,
    ReorderNode = 5,
    SetVisible = 6,
    BeginMutation = 7,
    CommitMutation = 8,
    SelectNode = 9,
    SetParameter = 10,
    RebuildPreview = 11,
    ReplaceProject = 12,
    ResetOrbit = 13,
    ReplaceLicense = 14,
    ClearLicense = 15,
    FetchPerformanceSnapshot = 17,
    ResetPerformanceSamples = 18,
    ApplyMaterialParameters = 19,
    PublishMaterialParameters = 20,
    ResetMaterialHistory = 21,
    SelectPublishedSource = 22,
    FetchPublishedMaterialDetail = 25,
    FetchTransformSessionDetail = 26,
    BeginMaterialChange = 27,
    ApplyMaterialValues = 28,
    CommitMaterialChange = 29,
    DiscardMaterialChange = 30,
    RedoMaterialChange = 31,
    CollapseMaterialChangesTo = 32,
    ResetMaterialHistoryWithValues = 33,
    CreatePattern = 34,
    CreateMaterial = 35,
    DeleteMaterial = 36,
    FetchMaterialSnapshot = 37,
    FetchAssetMaterialValues = 38,
    CreateProfileDocument = 39,
    RenameProfileDocument = 40,
    DuplicateProfileDocument = 41,
    SelectProfileDocument = 42,
    DeleteProfileDocument = 43,
    FetchProfileDocuments = 44,
    FetchSceneBackgroundSettings = 45,
    ApplyMaterialAsDefaults = 46,
    FetchMaterialTemplateVocabulary = 47,
    RenameMaterialTemplate = 48,
    DeleteMaterialTemplate = 49,
    CreateMaterialFolder = 50,
    RenameMaterialFolder = 51,
    DeleteMaterialFolder = 52,
    MoveMaterialAsset = 53,
    FormatMaterialDescriptor = 54,
    ValidateMaterialDescriptor = 55,
    FetchMaterialDescriptor = 56
}
