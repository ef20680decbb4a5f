using TypeGen.Core.TypeAnnotations;

namespace BrameVel.LicenseServer.Core.DTOs.Admin;

/// <summary>
/// One-off/time-boxed usage for a license (or, with AccountUserId/ComputerId, narrowed to
/// just one user/computer) — not every addition applies to any target. The model allows any
/// combination of those two fields (none, either, or both), but the admin
/// UI only ever sets one or the other, so this DTO does too; the server just persists
/// whatever it receives.
/// </summary>
[ExportTsClass(OutputDir = "../com.bramevel.licenseserver.client/src/gen/dtos/admin")]
public class CreateAdditionRequest
{
    /// <summary>The account the addition belongs to — not part of the Addition row itself
    /// (there's no such column), but needed to compute which licenses the addition can pick from.</summary>
    [TsDefaultValue("crypto.randomUUID()")]
    public Guid AccountId { get; set; }

    [TsDefaultValue("crypto.randomUUID()")]
    public Guid LicenseId { get; set; }

    [TsDefaultValue("0")]
    public int Amount { get; set; }

    /// <summary>
    /// When the addition stops counting toward availability. Null for OneTime additions
    /// (they rely on consumption being logged before Created instead — see Recurrence) and
    /// otherwise just an optional "until when" bound.
    /// </summary>
    public DateTimeOffset? EndDate { get; set; }

    [TsDefaultValue("LicenseConsumptionAdditionRecurrence.OneTime")]
    public LicenseConsumptionAdditionRecurrence Recurrence { get; set; }
    public Guid? AccountUserId { get; set; }
    public Guid? ComputerId { get; set; }
}

[ExportTsClass(OutputDir = "../com.bramevel.licenseserver.client/src/gen/dtos/admin")]
public class UpdateAdditionRequest
{
    [TsDefaultValue("0")]
    public int Amount { get; set; }

    public DateTimeOffset? EndDate { get; set; }

    [TsDefaultValue("LicenseConsumptionAdditionRecurrence.OneTime")]
    public LicenseConsumptionAdditionRecurrence Recurrence { get; set; }
}

/// <summary>
/// Additions are deliberately separate query endpoints (GetAccountAdditions/GetLicenseAdditions)
/// rather than appearing inside LicensesByAccountId's result — keep it that way; don't fold this
/// shape back into the consumption page's response.
/// </summary>
[ExportTsClass(OutputDir = "../com.bramevel.licenseserver.client/src/gen/dtos/admin")]
public class AdditionDto
{
    [TsDefaultValue("crypto.randomUUID()")]
    public Guid Id { get; set; }
    [TsDefaultValue("crypto.randomUUID()")]
    public Guid LicenseId { get; set; }
    public string LicenseName { get; set; } = string.Empty;
    [TsDefaultValue("0")]
    public int Amount { get; set; }
    [TsDefaultValue("LicenseConsumptionAdditionRecurrence.OneTime")]
    public LicenseConsumptionAdditionRecurrence Recurrence { get; set; }

    /// <summary>Immutable once set — Postgres's database behavior freezes Created on every update (see GetAdmin_UpsertLicenseConsumptionAddition).</summary>
    [TsDefaultValue("new Date()")]
    public DateTimeOffset Created { get; set; }
    public DateTimeOffset? EndDate { get; set; }

    /// <summary>Null means not targeted to one specific user.</summary>
    public Guid? AccountUserId { get; set; }

    /// <summary>Null means not targeted to one specific computer.</summary>
    public Guid? ComputerId { get; set; }
}
