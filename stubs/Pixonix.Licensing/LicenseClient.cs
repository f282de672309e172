// Stand-in for the Pixonix.Licensing client, which no registry serves, written from BradeZo's calls.
// It makes no network call and is never licensed: every activation, check and deactivation is
// refused because the licensing server cannot be reached, and no key is accepted.
namespace Pixonix.Licensing;

public sealed class LicenseOptions
{
    public string ServerUrl { get; set; } = "";
    public string PublicKey { get; set; } = "";
    public string AppId { get; set; } = "";
    public string AppVersion { get; set; } = "";
    public List<int> ProductIds { get; set; } = [];
}

public enum LicenseState { NotActivated, Active, Expired, Revoked }

public sealed class LicenseStatus
{
    public bool IsLicensed { get; init; }
    public string Message { get; init; } = "";
    public LicenseState State { get; init; }
    public string MaskedKey { get; init; } = "";
    public string Tier { get; init; } = "";
    public int SeatsUsed { get; init; }
    public int SeatsTotal { get; init; }
    public DateTimeOffset? ExpiresAt { get; init; }
}

public sealed record LicenseResult(bool Success, string Message);

public sealed class LicenseClient : IDisposable
{
    private const string Unreachable = "The licensing server cannot be reached.";

    public LicenseClient(LicenseOptions options)
    {
        if (string.IsNullOrWhiteSpace(options.PublicKey) || options.ProductIds.Count == 0 || !Uri.TryCreate(options.ServerUrl, UriKind.Absolute, out _))
            throw new ArgumentException("The licensing options are incomplete.", nameof(options));
    }

    public LicenseStatus Status { get; } = new() { Message = "Not activated. " + Unreachable };

    public event EventHandler<LicenseStatus>? StatusChanged;

    public bool IsRefreshDue => false;

    public void CheckOffline() => StatusChanged?.Invoke(this, Status);

    public Task<LicenseResult> StartupCheckAsync() => Refuse();

    public Task<LicenseResult> ValidateAsync() => Refuse();

    public Task<LicenseResult> DeactivateAsync() => Refuse();

    public Task<LicenseResult> ActivateAsync(string key) => Refuse();

    private static Task<LicenseResult> Refuse() => Task.FromResult(new LicenseResult(false, Unreachable));

    public void Dispose() { }
}
