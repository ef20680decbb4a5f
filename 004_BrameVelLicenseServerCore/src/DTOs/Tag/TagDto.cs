/*
 * Tag row as listed, with the number of accounts carrying it.
 */
using TypeGen.Core.TypeAnnotations;

namespace BrameVel.LicenseServer.Core.DTOs.Tag;

[ExportTsInterface(OutputDir = "../com.bramevel.licenseserver.client/src/gen/dtos/admin/tag")]
public class TagDto   
{
    public Guid Id { get; set; }             
    public string Name { get; set; } = default!;
    public int AccountCount { get; set; }        
}
