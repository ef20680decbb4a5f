/*
 * A signing key's public half and active flag, plus the versions attached to it, exported as
 * TypeScript classes with defaults.
 */
using TypeGen.Core.TypeAnnotations;

namespace BrameVel.LicenseServer.Core.DTOs.Licensing;

[ExportTsClass(OutputDir = "../com.bramevel.licenseserver.client/src/gen/dtos/licensing")]
public class KeyDto
{
    [TsDefaultValue("crypto.randomUUID()")]
    public Guid Id { get; set; }
    [TsDefaultValue("''")]
    public string PublicKey { get; set; }
    [TsDefaultValue("false")]
    public bool IsActive { get; set; }
    [TsDefaultValue("new Date()")]
    public DateTimeOffset CreatedDate { get; set; }
    /// <summary>
    /// Starts empty in both C# and TypeScript, so a key with no versions yields [] rather than
    /// null.
    /// </summary>
    [TsDefaultValue("[]")]
    public List<KeyVersionDto> Versions { get; set; } = [];
}

[ExportTsClass(OutputDir = "../com.bramevel.licenseserver.client/src/gen/dtos/licensing")]
public class KeyVersionDto
{
    [TsDefaultValue("crypto.randomUUID()")]
    public Guid Id { get; set; }
    [TsDefaultValue("''")]
    public string VersionNo { get; set; }
    [TsDefaultValue("new Date()")]
    public DateTimeOffset BuildDate { get; set; }
    [TsDefaultValue("''")]
    public string FriendlyVersion { get; set; }
}
