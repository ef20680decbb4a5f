/*
 * Returns the new key's id and public key text.
 */
namespace BrameVel.LicenseServer.Core.REST;

public class GenerateKeyResponse
{
    public Guid KeyId { get; set; }

    public string PublicKey { get; set; }
}
