/*
 * A branch a client may switch to, with its latest version data and the optional next branch,
 * whose three fields are nullable.
 */
namespace BrameVel.LicenseServer.Core.REST;

public class AvailableBranchDto
{
    public Guid Id { get; set; }
    public string Name { get; set; }
    public string BranchName { get; set; }
    public string LatestVersion { get; set; }
    public string LatestAssemblyVersion { get; set; }
    public string LatestBuildDate { get; set; }
    
    public string? NextBranchName { get; set; }
    public string? NextBranchBranchName { get; set; }
    public Guid? NextBranchId { get; set; }
}
