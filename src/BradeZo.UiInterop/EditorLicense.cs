/*
 * Immutable license status whose four positional values are required, while the busy flag, masked
 * key, tier, seat counts and offline limit are optional init-only extras with empty, zero or null
 * defaults.
 */
namespace BradeZo.UiInterop;

public sealed record EditorLicense(
    bool Licensed,
    string State,
    string Message,
    string PurchaseUrl)
{
    public bool Busy { get; init; }

    public string MaskedKey { get; init; } = "";

    public string Tier { get; init; } = "";

    public int SeatsUsed { get; init; }

    public int SeatsTotal { get; init; }

    public DateTimeOffset? OfflineUntil { get; init; }
}
