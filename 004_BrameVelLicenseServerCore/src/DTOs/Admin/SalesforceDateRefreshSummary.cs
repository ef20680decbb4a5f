using TypeGen.Core.TypeAnnotations;

namespace BrameVel.LicenseServer.Core.DTOs.Admin;

/// <summary>
/// What a bulk Salesforce date refresh did: totals for the run plus one
/// <see cref="SalesforceDateRefreshResult"/> row per processed account.
/// </summary>
[ExportTsClass(OutputDir = "../com.bramevel.licenseserver.client/src/gen/dtos/admin")]
public class SalesforceDateRefreshSummary
{
    /// <summary>How many accounts were eligible at the start of this run.</summary>
    [TsDefaultValue("0")]
    public int AccountsConsidered { get; set; }

    /// <summary>How many accounts Customer Management was actually called for.</summary>
    [TsDefaultValue("0")]
    public int AccountsCalled { get; set; }

    /// <summary>Total entitlements updated across this run.</summary>
    [TsDefaultValue("0")]
    public int EntitlementsUpdated { get; set; }

    /// <summary>Total matched entitlements skipped (admin override) across this run.</summary>
    [TsDefaultValue("0")]
    public int EntitlementsSkippedAdminOverride { get; set; }

    /// <summary>How many eligible accounts were NOT reached — candidates that existed at the
    /// start of the run but got neither a call nor an early-skip result. A client can use this to
    /// tell whether the run actually exhausted the set or stopped partway.</summary>
    [TsDefaultValue("0")]
    public int AccountsRemaining { get; set; }

    /// <summary>True when the run stopped because the caller dropped the connection rather
    /// than finishing. Lets a client distinguish a finished run from an interrupted one.</summary>
    public bool Cancelled { get; set; }

    public List<SalesforceDateRefreshResult> Results { get; set; } = new();
}
