/*
 * Request to generate a key and record its first version.
 */
namespace BrameVel.LicenseServer.Core.REST;

public class GenerateKeyRequest
{
    public string Version { get; set; }
    public string FriendlyVersion { get; set; }
    public DateTime BuildDate { get; set; }
}
