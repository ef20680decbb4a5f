using TypeGen.Core.TypeAnnotations;

namespace BrameVel.LicenseServer.Core.DTOs.Admin.Users;

/// <summary>
/// Unlike most DTOs in this repo (Account/License), Role/User shapes are defined here rather
/// than in LicenseServer.SDK — this admin UI is the only consumer, so no SDK versioning burden.
/// </summary>
[ExportTsInterface(OutputDir = "../com.bramevel.licenseserver.client/src/gen/dtos/admin/users")]
public class RoleDto
{
    public Guid Id { get; set; }
    public string Name { get; set; } = null!;
    public string? Description { get; set; }
    public RoleUserDto[] Users { get; set; } = [];
}

[ExportTsInterface(OutputDir = "../com.bramevel.licenseserver.client/src/gen/dtos/admin/users")]
public class RoleUserDto
{
    public Guid Id { get; set; }
    public string Email { get; set; } = null!;
    public string? DisplayName { get; set; }
}
