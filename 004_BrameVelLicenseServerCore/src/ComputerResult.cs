/*
 * Holds a computer's identity, name, entitlement and license text, revocation flag and a
 * string-to-string data map for returning to callers.
 */
namespace BrameVel.LicenseServer.Core;

public class ComputerResult
{
    public Guid Id { get; set; }
    public string? Name { get; set; }
    public bool ActiveEntitlement { get; set; }
    public string? ActiveLicenses { get; set; }
    public string? UserLicensed { get; set; }
    public bool IsRevoked { get; set; }
    public Dictionary<string, string> Data { get; set; }
}
