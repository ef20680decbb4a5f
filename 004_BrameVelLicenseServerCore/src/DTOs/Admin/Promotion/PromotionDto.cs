using System.ComponentModel.DataAnnotations;
using BrameVel.LicenseServer.Core.DTOs.Admin.License;
using TypeGen.Core.TypeAnnotations;

namespace BrameVel.LicenseServer.Core.DTOs.Admin.Promotion;

[ExportTsClass(OutputDir = "../com.bramevel.licenseserver.client/src/gen/dtos/admin/promotion/promotion")]
public class PromotionDto
{
    [TsDefaultValue("crypto.randomUUID()")]
    public Guid Id { get; set; }

    [TsDefaultValue("''")]
    public string Name { get; set; } = null!;

    public string? Description { get; set; }

    [TsDefaultValue("''")]
    public DateOnly StartDate { get; set; }

    public DateOnly? EndDate { get; set; }

    [TsDefaultValue("true")]
    public bool Enabled { get; set; }

    [TsDefaultValue("false")]
    public bool AutoEnroll { get; set; }

    [TsDefaultValue("PromotionDurationModel.FixedDuration")]
    public PromotionDurationModel DurationModel { get; set; }

    public int? DurationDays { get; set; }

    public DateOnly? BenefitEndDate { get; set; }

    [TsDefaultValue("0")]
    public int BenefitCount { get; set; }

    [TsDefaultValue("0")]
    public int EnrolledCount { get; set; }

    [TsDefaultValue("0")]
    public int PendingCount { get; set; }

    [TsDefaultValue("false")]
    public bool IsOfferOpen { get; set; }

    [TsDefaultValue("PromotionOfferState.Upcoming")]
    public PromotionOfferState OfferState { get; set; }

    /// <summary>Auto-enroll criteria tree, populated only when <see cref="AutoEnroll"/> is on.</summary>
    public PromotionCriteria? AutoEnrollCriteria { get; set; }

}

[ExportTsClass(OutputDir = "../com.bramevel.licenseserver.client/src/gen/dtos/admin/promotion")]
public class PromotionBenefitDto
{
    [TsDefaultValue("crypto.randomUUID()")]
    public Guid Id { get; set; }
    [TsDefaultValue("crypto.randomUUID()")]
    public Guid PromotionId { get; set; }
    [TsDefaultValue("crypto.randomUUID()")]
    public Guid LicenseId { get; set; }
    public string LicenseName { get; set; } = string.Empty;

    [TsDefaultValue("PromotionBenefitType.Entitlement")]
    public PromotionBenefitType BenefitType { get; set; }

    [TsDefaultValue("1")]
    public int Amount { get; set; }

    [TsDefaultValue("LicenseConsumptionAdditionRecurrence.WithReset")]
    public LicenseConsumptionAdditionRecurrence UsageRecurrence { get; set; }
}

/// <summary>
/// Refined response shapes (vs. the matching body DTOs below) — enrolled account rows carry
/// the effective end date (PromotionAccount.BenefitEndDate with fallback to the promotion's
/// own), entitlement benefits add the license name, computed benefit state, and promotion
/// name; the page still carries the raw benefit end date so per-account overrides can pre-populate
/// accurately. The request shapes stay separate because benefits are persisted separately (via
/// UpsertPromotionBenefit), so every body field still exists; only response-only fields are
/// added here.
/// </summary>
[ExportTsClass(OutputDir = "../com.bramevel.licenseserver.client/src/gen/dtos/admin/promotion")]
public class PromotionAccountDto
{
    [TsDefaultValue("crypto.randomUUID()")]
    public Guid Id { get; set; }
    [TsDefaultValue("crypto.randomUUID()")]
    public Guid PromotionId { get; set; }
    [TsDefaultValue("crypto.randomUUID()")]
    public Guid AccountId { get; set; }
    public string PromotionName { get; set; } = string.Empty;
    public string AccountName { get; set; } = string.Empty;

    [TsDefaultValue("new Date()")]
    public DateTimeOffset EnrolledAt { get; set; }
    public DateTimeOffset? ActivatedAt { get; set; }

    [TsDefaultValue("PromotionEnrollmentSource.Manual")]
    public PromotionEnrollmentSource Source { get; set; }
    public string? EnrolledByName { get; set; }

    /// <summary>
    /// The account's own end date if set, falling back to
    /// <see cref="PromotionDto.BenefitEndDate"/>.
    /// </summary>
    public DateTimeOffset? BenefitEndDate { get; set; }
    public DateTimeOffset? UnenrolledAt { get; set; }

    [TsDefaultValue("false")]
    public bool BenefitActive { get; set; }
}

[ExportTsClass(OutputDir = "../com.bramevel.licenseserver.client/src/gen/dtos/admin/promotion")]
public class EnrollAccountsRequest
{
    [TsDefaultValue("false")]
    public bool IgnoreOfferWindow { get; set; }

    public Guid[] AccountIds { get; set; } = [];
}

/// <summary>
/// The promotion's own editable fields, shared by create and update bodies.
/// </summary>
[ExportTsClass(OutputDir = "../com.bramevel.licenseserver.client/src/gen/dtos/admin/promotion")]
public class PromotionUpsertDto
{
    [TsDefaultValue("''")]
    [Required]
    [MaxLength(250)]
    public string Name { get; set; } = null!;

    [MaxLength(2000)]
    public string? Description { get; set; }

    [TsDefaultValue("''")]
    public DateOnly StartDate { get; set; }

    public DateOnly? EndDate { get; set; }

    [TsDefaultValue("PromotionDurationModel.FixedDuration")]
    public PromotionDurationModel DurationModel { get; set; } = PromotionDurationModel.FixedDuration;

    public int? DurationDays { get; set; }

    public DateOnly? BenefitEndDate { get; set; }
}

[ExportTsClass(OutputDir = "../com.bramevel.licenseserver.client/src/gen/dtos/admin/promotion")]
public class PromotionCreateDto : PromotionUpsertDto
{
    [TsDefaultValue("false")]
    public bool AutoEnroll { get; set; }

    public PromotionCriteria? AutoEnrollCriteria { get; set; }

    /// <summary>Initial audience (AccountIds) and benefits (license + type pickers).</summary>
    public List<PromotionBenefitUpsertDto> Benefits { get; set; } = new();

    public Guid[] AccountIds { get; set; } = [];
}

/// <summary>
/// Create page license picker (WithPromotionLicensesPage): the object-supplied subset of
/// WithLicensePage fields the client type-narrows on (licenseType/isMetered/isTiered), used
/// to scope the picker to product licenses with an enabled consumption model.
/// </summary>
[ExportTsClass(OutputDir = "../com.bramevel.licenseserver.client/src/gen/dtos/admin/promotion")]
public class PromotionLicenseOptionDto
{
    [TsDefaultValue("crypto.randomUUID()")]
    public Guid Id { get; set; }
    [TsDefaultValue("''")]
    public string Name { get; set; } = string.Empty;
    [TsDefaultValue("LicenseType.Product")]
    public LicenseType LicenseType { get; set; }

    [TsDefaultValue("false")]
    public bool IsMetered { get; set; }
    [TsDefaultValue("false")]
    public bool IsTiered { get; set; }
}
