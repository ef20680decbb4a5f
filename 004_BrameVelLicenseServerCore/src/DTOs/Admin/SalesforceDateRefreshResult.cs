using TypeGen.Core.TypeAnnotations;

namespace BrameVel.LicenseServer.Core.DTOs.Admin;

/// <summary>
/// Per-account outcome of a "refresh license dates" run against Salesforce — either a
/// per-account run from the account page, or one leg of a bulk run from the license dates
/// popup. Exactly one of these shapes appears per account in the pack, so the client can
/// explain *why* each account was processed or skipped without a separate lookup.
/// </summary>
[ExportTsClass(OutputDir = "../com.bramevel.licenseserver.client/src/gen/dtos/admin")]
public class SalesforceDateRefreshResult
{
    [TsDefaultValue("crypto.randomUUID()")]
    public Guid AccountId { get; set; }
    public string? AccountName { get; set; }

    /// <summary>
    /// The Salesforce Account Id the lookup ran against — needed by the client to render a link
    /// out to Salesforce. Null when <see cref="SkippedReason"/> is set (we never looked up).
    /// </summary>
    public string? SalesforceAccountId { get; set; }

    /// <summary>
    /// Why the account was skipped before/at the lookup (e.g. no linked Salesforce account, or
    /// the account runs in simulated auth mode). Null when the account was actually looked up.
    /// </summary>
    public string? SkippedReason { get; set; }

    /// <summary>
    /// True when Customer Management was actually called for this account, false when a stored
    /// timestamp or an early skip meant we never made the call.
    /// </summary>
    public bool CalledCustomerManagement { get; set; }

    /// <summary>
    /// Free-text description of a failed call (e.g. a 400 from CM for a license Salesforce's
    /// products handler didn't resolve), naming the failing phase so an admin reading the pack
    /// can see what actually went wrong. Null when the call succeeded or wasn't made.
    /// </summary>
    public string? LookupOutcome { get; set; }

    /// <summary>How many active licenses Salesforce returned for this account.</summary>
    [TsDefaultValue("0")]
    public int LicenseRecordsReturned { get; set; }

    /// <summary>How many of those carried a date field at all (Effective_End_Date__c and/or Term_End_Date__c).</summary>
    [TsDefaultValue("0")]
    public int LicenseDatesReturned { get; set; }

    /// <summary>How many non-canceled/expired entitlements this account has, before per-license matching.</summary>
    [TsDefaultValue("0")]
    public int EntitlementsConsidered { get; set; }

    /// <summary>How many entitlements actually got their ExpirationDate updated this run.</summary>
    [TsDefaultValue("0")]
    public int EntitlementsUpdated { get; set; }

    /// <summary>How many matched entitlements were skipped because an admin had overridden the expiration in the website.</summary>
    [TsDefaultValue("0")]
    public int EntitlementsSkippedAdminOverride { get; set; }
}
