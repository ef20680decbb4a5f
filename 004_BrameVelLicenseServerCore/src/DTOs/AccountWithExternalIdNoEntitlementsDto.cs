/*
 * Two account shapes exported as TypeScript classes into the dashboard folder: one without an
 * external id but with an entitlement count, one with an external id but no count.
 */
using TypeGen.Core.TypeAnnotations;

namespace BrameVel.LicenseServer.Core.DTOs;

/// <summary>
/// CreatedDate is nullable here and has no TypeScript default, unlike the required CreatedDate of
/// the class below.
/// </summary>
[ExportTsClass(OutputDir = "../com.bramevel.licenseserver.client/src/gen/dtos/dashboard")]
public class AccountWithoutExternalIdDto
{
    [TsDefaultValue("crypto.randomUUID()")]
    public Guid Id { get; set; }
    [TsDefaultValue("''")]
    public string Name { get; set; }
    [TsDefaultValue("''")]
    public string AccountType { get; set; }
    
    public DateTime? CreatedDate { get; set; }
    
    [TsDefaultValue("0")]
    public int EntitlementCount { get; set; }
}

[ExportTsClass(OutputDir = "../com.bramevel.licenseserver.client/src/gen/dtos/dashboard")]
public class AccountWithExternalIdNoEntitlementsDto
{
    [TsDefaultValue("crypto.randomUUID()")]
    public Guid Id { get; set; }
    [TsDefaultValue("''")]
    public string Name { get; set; }
    [TsDefaultValue("''")]
    public string? ExternalId { get; set; }
    [TsDefaultValue("''")]
    public string AccountType { get; set; }

    /// <summary>
    /// Non-nullable here, so the generated class starts with the current date.
    /// </summary>
    [TsDefaultValue("new Date()")]
    public DateTime CreatedDate { get; set; }
}
