/*
 * Recently created entitlement grouped by name, with a count and the minimal accounts that
 * received it.
 */
using BrameVel.LicenseServer.Core.DTOs.Admin.General;
using TypeGen.Core.TypeAnnotations;

namespace BrameVel.LicenseServer.Core.DTOs;

[ExportTsClass(OutputDir = "../com.bramevel.licenseserver.client/src/gen/dtos/dashboard")]
public class NewEntitlementsDto
{
    [TsDefaultValue("crypto.randomUUID()")]
    public Guid Id { get; set; }
    [TsDefaultValue("''")]
    public string Name { get; set; }
    [TsDefaultValue("0")]
    public int Count { get; set; }
    [TsDefaultValue("[]")]
    public MinAccountDto[] Accounts { get; set; } = Array.Empty<MinAccountDto>();
}
