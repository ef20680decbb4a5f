using TypeGen.Core.TypeAnnotations;

namespace BrameVel.LicenseServer.Core.REST;

[ExportTsInterface(OutputDir = "../com.bramevel.licenseserver.client/src/gen/dtos")]
public class ConsumptionResponse
{
    /// <summary>
    /// The account that requested consumption (for traditional licenses)
    /// </summary>
    public Guid? AccountId { get; set; }

    /// <summary>
    /// The computer where the license is being used
    /// </summary>
    public Guid? ComputerId { get; set; }
    
    /// <summary>
    /// The user account that requested consumption (for usage-based licenses)
    /// </summary>
    public Guid? AccountUserId { get; set; }

    /// <summary>
    /// The license that was consumed or attempted to be consumed
    /// </summary>
    public Guid? LicenseId { get; set; }

    /// <summary>
    /// The master user ID associated with the consumption
    /// </summary>
    public Guid? UserId { get; set; }

    /// <summary>
    /// Whether the consumption was successful
    /// </summary>
    public bool Successful { get; set; }

    /// <summary>
    /// The consumption ID (if successful)
    /// </summary>
    public Guid? ConsumptionId { get; set; }

    /// <summary>
    /// Error message if consumption failed
    /// </summary>
    public string? ErrorMessage { get; set; }

    /// <summary>
    /// Number of units consumed (if successful)
    /// </summary>
    public int? Consumed { get; set; }
}
