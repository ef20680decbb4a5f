namespace BrameVel.LicenseServer.Core.REST;

/// <summary>
/// Represents a license that is consumed/in use and associated with a computer
/// </summary>
public class UsedLicense
{
    public string ComputerName { get; set; }
    public Guid ComputerId { get; set; }
    public DateTime ActivationDate { get; set; }
    public DateTime? LastSeen { get; set; }
    public string User { get; set; }
    public Guid UserId { get; set; }
    public Guid LicenseId { get; set; }
}
