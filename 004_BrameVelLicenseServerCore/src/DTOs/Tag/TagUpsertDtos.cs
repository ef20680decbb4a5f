/*
 * Input bodies for creating or renaming a tag and for setting the full list of tags on an account.
 */
using System.ComponentModel.DataAnnotations;
using TypeGen.Core.TypeAnnotations;

namespace BrameVel.LicenseServer.Core.DTOs.Tag;

[ExportTsInterface(OutputDir = "../com.bramevel.licenseserver.client/src/gen/dtos/admin/tag")]
public class TagUpsertDto 
{
    /// <summary>
    /// Model validation rejects a missing name and one longer than 100 characters, e.g. 101.
    /// </summary>
    [Required, MaxLength(100)]              
    public string Name { get; set; } = default!;
}

[ExportTsInterface(OutputDir = "../com.bramevel.licenseserver.client/src/gen/dtos/admin/tag")]
public class AccountTagsUpdateDto
{
    public Guid[] TagIds { get; set; } = Array.Empty<Guid>();   
}
