using TypeGen.Core.TypeAnnotations;

namespace BrameVel.LicenseServer.Core.DTOs.Admin;

// DTOs for the service API key admin pages. There is deliberately no service-layer contract
// backing these: service API keys are a standalone security concern in LS that no other product
// touches, so these shapes are defined (and can change) with this surface itself.

[ExportTsClass(OutputDir = "../com.bramevel.licenseserver.client/src/gen/dtos/admin")]
public class ServiceApiKeyDto
{
    [TsDefaultValue("crypto.randomUUID()")]
    public Guid Id { get; set; }
    [TsDefaultValue("''")]
    public string Name { get; set; } = null!;

    /// <summary>
    /// A masked preview of the key, enough to tell keys apart without ever returning the full key
    /// after creation/regeneration, which is when the hashed key is written.
    /// </summary>
    [TsDefaultValue("''")]
    public string KeyPreview { get; set; } = null!;

    /// <summary>
    /// Flat, denormalized names rather than a nested user DTO: this page only lists/filters keys
    /// (no user picker and no user-object round trip), unlike UserLicensePage (which picks/displays
    /// full users and so uses the shared UserSearchResult) or UserPage (which works on Users via the
    /// shared UserDto). Keep this flat if the page stays list/filter-only; consolidate with the
    /// shared DTOs if key-to-user editing is ever added.
    /// </summary>
    [TsDefaultValue("crypto.randomUUID()")]
    public Guid UserId { get; set; }
    [TsDefaultValue("''")]
    public string UserName { get; set; } = null!;
    [TsDefaultValue("new Date()")]
    public DateTimeOffset Created { get; set; }
    public DateTimeOffset? ExpirationDate { get; set; }
    public string[] Scopes { get; set; } = [];
    public IpWhitelistDto[] IpWhitelist { get; set; } = [];
}

[ExportTsClass(OutputDir = "../com.bramevel.licenseserver.client/src/gen/dtos/admin")]
public class IpWhitelistDto
{
    [TsDefaultValue("''")]
    public string IpAddress { get; set; } = null!;
    [TsDefaultValue("IpAddressType.IPv4")]
    public IpAddressType Type { get; set; }
}

[ExportTsClass(OutputDir = "../com.bramevel.licenseserver.client/src/gen/dtos/admin")]
public class ServiceApiKeyCreatedDto
{
    [TsDefaultValue("crypto.randomUUID()")]
    public Guid Id { get; set; }

    /// <summary>
    /// The full API key. Returned exactly once, at creation. The endpoint never stores this
    /// value; only its hash is persisted, by design (see ApiKeyConsumerExtensions).
    /// </summary>
    [TsDefaultValue("''")]
    public string Key { get; set; } = null!;
    [TsDefaultValue("''")]
    public string Name { get; set; } = null!;
    public string[] Scopes { get; set; } = [];
    public IpWhitelistDto[]? IpWhitelist { get; set; }
    public DateTimeOffset? ExpirationDate { get; set; }
}

[ExportTsClass(OutputDir = "../com.bramevel.licenseserver.client/src/gen/dtos/admin")]
public class ServiceApiKeyRegeneratedDto
{
    [TsDefaultValue("crypto.randomUUID()")]
    public Guid Id { get; set; }

    /// <summary>
    /// The new plaintext key. Returned exactly once, at regeneration. A regenerate rotates the
    /// key in place (the Postgres procedure rewrites only the hashed key column; every other
    /// field is left alone on purpose), so there's no new row id to hand back.
    /// </summary>
    [TsDefaultValue("''")]
    public string Key { get; set; } = null!;
    [TsDefaultValue("''")]
    public string Name { get; set; } = null!;
    [TsDefaultValue("''")]
    public string Message { get; set; } = null!;
}

[ExportTsClass(OutputDir = "../com.bramevel.licenseserver.client/src/gen/dtos/admin")]
public class CreateServiceApiKeyRequest
{
    [TsDefaultValue("''")]
    public string Name { get; set; } = null!;
    public string[] Scopes { get; set; } = [];
    public IpWhitelistEntryRequest[]? IpWhitelist { get; set; }
    public DateTime? ExpirationDate { get; set; }
}

[ExportTsClass(OutputDir = "../com.bramevel.licenseserver.client/src/gen/dtos/admin")]
public class UpdateServiceApiKeyRequest
{
    [TsDefaultValue("''")]
    public string Name { get; set; } = null!;
    public string[] Scopes { get; set; } = [];
    public IpWhitelistEntryRequest[]? IpWhitelist { get; set; }
    public DateTime? ExpirationDate { get; set; }
}

[ExportTsClass(OutputDir = "../com.bramevel.licenseserver.client/src/gen/dtos/admin")]
public class IpWhitelistEntryRequest
{
    [TsDefaultValue("''")]
    public string IpAddress { get; set; } = null!;
    [TsDefaultValue("IpAddressType.IPv4")]
    public IpAddressType Type { get; set; }
}
