using BrameVel.LicenseServer.Core.DTOs.Admin.Account;
using TypeGen.Core.TypeAnnotations;

namespace BrameVel.LicenseServer.Core.DTOs.Admin.Promotion;

/// <summary>
/// Criteria tree for auto-enrollment: evaluated by the client for live account previews, by
/// <c>GetAdmin_PreviewPromotionCriteria</c> server-side for the enrollment page, and (after the
/// client renders it to plain SQL) by <c>dp_admin_UpsertPromotion</c> for the consumption scan.
/// Defined in this repo rather than LicenseServer.SDK — the admin UI is the only consumer, so no
/// SDK versioning burden.
/// </summary>
[ExportTsClass(OutputDir = "../com.bramevel.licenseserver.client/src/gen/models")]
public class PromotionCriteria
{
    [TsDefaultValue("CriteriaCombinator.And")]
    public CriteriaCombinator Combinator { get; set; } = CriteriaCombinator.And;

    public List<PromotionCriteriaGroup> Groups { get; set; } = new();
}

[ExportTsClass(OutputDir = "../com.bramevel.licenseserver.client/src/gen/models")]
public class PromotionCriteriaGroup
{
    [TsDefaultValue("CriteriaCombinator.And")]
    public CriteriaCombinator Combinator { get; set; } = CriteriaCombinator.And;

    public List<PromotionCriterion> Conditions { get; set; } = new();
}

[ExportTsClass(OutputDir = "../com.bramevel.licenseserver.client/src/gen/models")]
public class PromotionCriterion
{
    [TsDefaultValue("CriterionField.AccountType")]
    public CriterionField Field { get; set; } = CriterionField.AccountType;

    [TsDefaultValue("CriterionOperator.Equal")]
    public CriterionOperator Operator { get; set; } = CriterionOperator.Equal;

    /// <summary>Account types to match with <see cref="Operator"/>.</summary>
    public List<AccountType> AccountTypes { get; set; } = new();

    /// <summary>Seat-count bound for Seats conditions.</summary>
    public int? Seats { get; set; }

    /// <summary>Licenses an account holds entitlement to (any-of / none-of).</summary>
    public List<Guid> LicenseIds { get; set; } = new();

    /// <summary>Tags assigned to an account (any-of / none-of).</summary>
    public List<Guid> TagIds { get; set; } = new();
}
