using TypeGen.Core.TypeAnnotations;

namespace BrameVel.LicenseServer.Core.REST;


[ExportTsInterface(OutputDir = "../com.bramevel.licenseserver.client/src/gen/dtos")]
public class ConsumptionRequest
{
    /// <summary>
    /// The account requesting consumption (for traditional licenses)
    /// </summary>
    public Guid? AccountId { get; set; }

    /// <summary>
    /// The user account requesting consumption (for usage-based licenses)
    /// </summary>
    public Guid? AccountUserId { get; set; }

    /// <summary>
    /// The computer where the license is being used
    /// </summary>
    public Guid? ComputerId { get; set; }

    /// <summary>
    /// The license being consumed
    /// </summary>
    public Guid LicenseId { get; set; }

    /// <summary>
    /// Amount to consume
    /// </summary>
    public int ConsumptionRequested { get; set; }
}
