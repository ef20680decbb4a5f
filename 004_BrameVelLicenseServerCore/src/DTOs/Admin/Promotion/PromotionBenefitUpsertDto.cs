/*
 * Benefit authoring payload whose C# initial values for BenefitType, Amount and UsageRecurrence
 * match its TypeScript defaults.
 */
using System;
using System.Text.Json.Serialization;
using BrameVel.LicenseServer.Core.DTOs.Admin.General;
using TypeGen.Core.TypeAnnotations;

namespace BrameVel.LicenseServer.Core.DTOs.Admin.Promotion
{
	/// <summary>
	/// Authoring shape for a promotion benefit.
	/// </summary>
	[ExportTsClass(OutputDir = "../com.bramevel.licenseserver.client/src/gen/dtos/admin/promotion")]
	public class PromotionBenefitUpsertDto
	{
		/// <summary>
		/// LicenseId is the exception: C# starts at Guid.Empty, while the TypeScript default
		/// generates a random id.
		/// </summary>
		[TsDefaultValue("crypto.randomUUID()")]
		public Guid LicenseId { get; set; }

		/// <summary>
		/// No initializer is needed, since the default 0 is Entitlement.
		/// </summary>
		[TsDefaultValue("PromotionBenefitType.Entitlement")]
		public PromotionBenefitType BenefitType { get; set; }

		[TsDefaultValue("1")]
		public int Amount { get; set; } = 1;

		[TsDefaultValue("LicenseConsumptionAdditionRecurrence.WithReset")]
		public LicenseConsumptionAdditionRecurrence UsageRecurrence { get; set; } = LicenseConsumptionAdditionRecurrence.WithReset;
	}
}
