/*
 * Returns the new version id, its key and the version string.
 */
namespace BrameVel.LicenseServer.Core.REST;

public class AttachVersionResponse
{
    public Guid VersionId { get; set; }
    public Guid KeyId { get; set; }
    public string Version { get; set; }
}
