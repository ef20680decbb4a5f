/*
 * Holds a created account with its license count, product and add-ons; a second class carries the
 * raw fields for a new entitlement.
 */
using TypeGen.Core.TypeAnnotations;

namespace BrameVel.LicenseServer.Core.DTOs;

[ExportTsClass(OutputDir = "../com.bramevel.licenseserver.client/src/gen/dtos/dashboard")]
public class AccountsCreatedDto
{
    [TsDefaultValue("crypto.randomUUID()")]
    public Guid Id { get; set; }
    [TsDefaultValue("''")]
    public string Name { get; set; }

    [TsDefaultValue("new Date()")]
    public DateTime CreatedDate { get; set; }
    
    [TsDefaultValue("0")]
    public int Licenses { get; set; }
    [TsDefaultValue("''")]
    public string Product { get; set; }
    public string? AddOnsRaw { get; set; }

    /// <summary>
    /// Read-only and derived from AddOnsRaw, so setting add-ons means writing the comma-separated
    /// raw string.
    /// </summary>
    [TsDefaultValue("[]")]
    public string[] AddOns
    {
        // "a,b" gives ["a","b"], null gives an empty array, but "" gives one empty string and
        // spaces around commas are kept.
        get => this.AddOnsRaw?.Split(',') ?? [];
    }
}


public class NewEntitlementRaw
{
    public Guid LicenseId { get; set; }
    public string Name { get; set; }
    public Guid AccountId { get; set; }
    public string AccountName { get; set; }
}
