using System;
using TypeGen.Core.TypeAnnotations;

namespace BrameVel.LicenseServer.Core.DTOs.Admin.Promotion
{
	/// <summary>
	/// Lightweight account row for the promotion enrollment panel, carrying an enrolled flag.
	/// </summary>
	[ExportTsClass(OutputDir = "../com.bramevel.licenseserver.client/src/gen/dtos/admin/promotion")]
	public class PromotionAccountPickDto
	{
		[TsDefaultValue("crypto.randomUUID()")]
		public Guid Id { get; set; }
		[TsDefaultValue("''")]
		public string Name { get; set; } = string.Empty;
		[TsDefaultValue("false")]
		public bool IsEnrolled { get; set; }
	}

	/// <summary>
	/// Outcome of an enroll pass: the account ids per result, plus a failure count.
	/// </summary>
	[ExportTsClass(OutputDir = "../com.bramevel.licenseserver.client/src/gen/dtos/admin/promotion")]
	public class EnrollAccountsResultDto
	{
		public Guid[] Enrolled { get; set; } = [];
		public Guid[] Pending { get; set; } = [];
		public Guid[] AlreadyEnrolled { get; set; } = [];
		public Guid[] OfferClosed { get; set; } = [];
		[TsDefaultValue("0")]
		public int Failed { get; set; }
	}

	/// <summary>
	/// Preview of which accounts a criteria tree matches, plus the reasons each matched.
	/// </summary>
	[ExportTsClass(OutputDir = "../com.bramevel.licenseserver.client/src/gen/dtos/admin/promotion")]
	public class PromotionCriteriaPreviewDto
	{
		[TsDefaultValue("0")]
		public int AccountsChecked { get; set; }
		[TsDefaultValue("0")]
		public int MatchCount { get; set; }
		public PromotionCriteriaMatchDto[] Matches { get; set; } = [];
	}

	/// <summary>
	/// One matched account in a criteria preview: who matched and why.
	/// </summary>
	[ExportTsClass(OutputDir = "../com.bramevel.licenseserver.client/src/gen/dtos/admin/promotion")]
	public class PromotionCriteriaMatchDto
	{
		[TsDefaultValue("crypto.randomUUID()")]
		public Guid Id { get; set; }
		[TsDefaultValue("''")]
		public string AccountName { get; set; } = string.Empty;
		[TsDefaultValue("AccountType.Normal")]
		public Account.AccountType AccountType { get; set; }
		public string[] Reasons { get; set; } = [];
	}
}
