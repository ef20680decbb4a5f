namespace BrameVel.LicenseServer.Core.REST;

/// <summary>
/// Represents information about an available license
/// </summary>
public class AvailableLicense
{
    public Guid Id { get; set; }
    public string Name { get; set; }
    public int SeatCount { get; set; }
    public UsedLicense[] Used { get; set; } = [];

}

public class AvailableLicenseResponse
{
    public AvailableLicense[] AvailableLicenses { get; set; } = [];
}
