using TypeGen.Core.TypeAnnotations;

namespace BrameVel.LicenseServer.Core.DTOs.Admin.Users;

/// <summary>
/// A LicenseServer admin user and the roles they hold, as shown grouped-by-user on the
/// Users admin page (and as opposed to <see cref="RoleDto"/>, which is the same data grouped
/// the other way). Embedded in responses as Vue/TypeScript interfaces — see the readonly
/// <c>RolesByUser</c> data source in <c>com.bramevel.licenseserver.sql/datasource.xml</c>
/// and the corresponding Postgres admin procedure/function method names in
/// <c>GetAdmin_GetUsers</c>/<c>GetAdmin_GetUserDetails</c>/<c>GetAdmin_AddUserRole</c>/
/// <c>GetAdmin_DeleteUserRole</c> and their functions.
/// </summary>
[ExportTsInterface(OutputDir = "../com.bramevel.licenseserver.client/src/gen/dtos/admin/users")]
public class UserDto
{
    public Guid Id { get; set; }
    public string ExternalId { get; set; } = null!;
    public string? Email { get; set; }
    public string? FirstName { get; set; }
    public string? LastName { get; set; }
    public string? DisplayName { get; set; }
    public bool IsSystemUser { get; set; }
    public List<UserRoleDto> Roles { get; set; } = new();
}

[ExportTsInterface(OutputDir = "../com.bramevel.licenseserver.client/src/gen/dtos/admin/users")]
public class UserRoleDto
{
    public Guid Id { get; set; }
    public Guid RoleId { get; set; }
    public string RoleName { get; set; } = null!;
    public string? RoleDescription { get; set; }
}
