/*
 * Branch data exported as TypeScript interfaces into the branches folder. BranchDto is the read
 * model: it nests its current version, its full version list, the computers and accounts given
 * access, and optionally another BranchDto as its follow-up, so a chain of branches nests one
 * level per follow-up. BranchEditDto is the write model and refers to the follow-up only by its
 * Guid. BranchAccessEditDto links a branch to an account and, optionally, one computer. Because
 * these are interfaces, the generated TypeScript gets no default values; the empty-array
 * initializers only affect C# objects, which serialize [] rather than null unless a caller assigns
 * null.
 */
using BrameVel.LicenseServer.Core.DTOs.Admin.Account;
using BrameVel.LicenseServer.Core.DTOs.Admin.Computer;
using TypeGen.Core.TypeAnnotations;

namespace BrameVel.LicenseServer.Core.DTOs.Branches;

[ExportTsInterface(OutputDir = "../com.bramevel.licenseserver.client/src/gen/dtos/branches")]
public class BranchDto
{
    public Guid Id { get; set; }
    /// <summary>
    /// The name that is being provided during the registration
    /// </summary>
    public string BranchName { get; set; }
    public BranchAvailability Availability { get; set; }
    public bool Enabled { get; set; }
    public string? PublicName { get; set; }
    public BranchVersionDto Current { get; set; }
    /// <summary>
    /// Nullable and of the same type, so a branch can point to another full branch object.
    /// </summary>
    public BranchDto? FollowupBranch { get; set; }
    public  BranchComputerAccessDto[] Computers { get; set; } = Array.Empty<BranchComputerAccessDto>();
    public BranchAccountAccessDto[] Accounts { get; set; } = Array.Empty<BranchAccountAccessDto>();
    public BranchVersionDto[] Versions { get; set; } = Array.Empty<BranchVersionDto>();
}

[ExportTsInterface(OutputDir = "../com.bramevel.licenseserver.client/src/gen/dtos/branches")]
public class BranchComputerAccessDto
{
    /// <summary>
    /// Id of the access record itself, separate from the computer's own id.
    /// </summary>
    public Guid AccessId { get; set; }
    public ComputerDto Computer { get; set; }
}
[ExportTsInterface(OutputDir = "../com.bramevel.licenseserver.client/src/gen/dtos/branches")]
public class BranchVersionDto
{
    public Guid Id { get; set; }
    public string? Version { get; set; }
    public string? AssemblyVersion { get; set; }
    public string? InstallerVersion { get; set; }
    public string BuildDate { get; set; }
    /// <summary>
    /// CDN URL to retrieve this version
    /// </summary>
    [TsMemberName("cdnUrl")]
    public string CDNUrl { get; set; }
    /// <summary>
    /// Blob URL to retrieve this version.
    /// </summary>
    public string BlobUrl { get; set; }

    public string MapUrl { get; set; }
    public BranchVersionDebugSymbolDto[] DebugSymbols { get; set; } = Array.Empty<BranchVersionDebugSymbolDto>();
    public BranchVersionOfflineDownloadDto[] OfflineDownloads { get; set; } = Array.Empty<BranchVersionOfflineDownloadDto>();
}

[ExportTsInterface(OutputDir = "../com.bramevel.licenseserver.client/src/gen/dtos/branches")]
public class BranchVersionOfflineDownloadDto
{
    public string BlobUrl { get; set; }
    [TsMemberName("cdnUrl")]
    public string CDNUrl { get; set; }
    public string CountryCode { get; set; }
}

[ExportTsInterface(OutputDir = "../com.bramevel.licenseserver.client/src/gen/dtos/branches")]
public class BranchVersionDebugSymbolDto
{
    public string Name { get; set; }
    public string Url { get; set; }
}

[ExportTsInterface(OutputDir = "../com.bramevel.licenseserver.client/src/gen/dtos/branches")]
public class BranchAccountAccessDto
{
    public Guid AccessId { get; set; }
    public AccountDto Account { get; set; }
}

[ExportTsInterface(OutputDir = "../com.bramevel.licenseserver.client/src/gen/dtos/branches")]
public class BranchEditDto
{
    /// <summary>
    /// Nullable, unlike BranchDto.Id.
    /// </summary>
    public Guid? Id { get; set; }

    /// <summary>
    ///     The name that is being provided during the registration
    /// </summary>
    public string BranchName { get; set; }

    public string? PublicName { get; set; }
    public BranchAvailability Availability { get; set; }
    public bool Enabled { get; set; }
    /// <summary>
    /// Only the follow-up branch's id, where the read model nests the whole branch.
    /// </summary>
    public Guid? FollowUp { get; set; }
}

[ExportTsInterface(OutputDir = "../com.bramevel.licenseserver.client/src/gen/dtos/branches")]
public class BranchAccessEditDto
{
    public Guid? AccessId { get; set; }
    public Guid BranchId { get; set; }
    public Guid AccountId { get; set; }
    /// <summary>
    /// Optional, so an access entry can name an account without naming a computer.
    /// </summary>
    public Guid? ComputerId { get; set; }
}
