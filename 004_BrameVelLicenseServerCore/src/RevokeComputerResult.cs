/*
 * Outcome of revoking a computer: success, the revocation date, how many entitlements were revoked
 * and an optional error message.
 */
namespace BrameVel.LicenseServer.Core;

public class RevokeComputerResult
{
    public bool Success { get; set; }
    public Guid ComputerId { get; set; }
    public DateTime? RevokedDate { get; set; }
    public int EntitlementsRevoked { get; set; }
    public string? ErrorMessage { get; set; }
}
