/*
 * Asks how much of each license is used against its total, for a user account and/or computer at
 * an optional point in time. The response groups one LicenseAvailability per license and subject,
 * each with a composite string Id built from the ids that are set. Nullable request fields let a
 * caller narrow by user, computer or license list; the response echoes an account id and the date
 * used.
 */
using TypeGen.Core.TypeAnnotations;

namespace BrameVel.LicenseServer.Core.REST;

[ExportTsInterface(OutputDir = "../com.bramevel.licenseserver.client/src/gen/dtos")]
public class UsageAvailabilityRequest
{
    public Guid? AccountUserId { get; set; }
    public Guid? ComputerId { get; set; }

    public Guid[]? LicenseIds { get; set; }

    public DateTime? AsOf { get; set; }
}

[ExportTsInterface(OutputDir = "../com.bramevel.licenseserver.client/src/gen/dtos")]
public class UsageAvailabilityResponse
{
    public Guid? AccountId { get; set; }
    public LicenseAvailability[] Availablities { get; set; } = [];
    public DateTimeOffset? AsOf { get; set; }
}

[ExportTsInterface(OutputDir = "../com.bramevel.licenseserver.client/src/gen/dtos")]
public class LicenseAvailability
{
    /// <summary>
    /// Joins the set ids with underscores and skips null ones: license L with user U and no
    /// computer gives "L_U", and all three give "L_U_C"; a null LicenseId adds nothing, so only
    /// "_U" would remain.
    /// </summary>
    public string Id => this.LicenseId + (this.AccountUserId != null ? "_" + this.AccountUserId : "") + (this.ComputerId != null ? "_" + this.ComputerId : "");

    public Guid? LicenseId { get; set; }

    public string LicenseName { get; set; }
    public int Used { get; set;}
    public int Total { get; set;}
    
    /// <summary>
    /// Nullable, while ResetModel always holds a value.
    /// </summary>
    public LicenseConsumptionPerModel? PerModel { get; set; }
    public LicenseConsumptionResetModel ResetModel { get; set; }
    
    public Guid? ComputerId { get; set; }
    public Guid? AccountUserId { get; set; }
}
