/*
 * Request to attach a version and its build date to an existing key.
 */
namespace BrameVel.LicenseServer.Core.REST;

public class AttachVersionRequest
{
    public Guid KeyId { get; set; }
    public string Version { get; set; }
    public string FriendlyVersion { get; set; }
    public DateTime BuildDate { get; set; }
}
