/*
 * Models account license grants as a read row with its per-computer activations, plus an edit
 * payload. The read row places the account and license names next to their ids. It nests
 * AccountComputerEntitlementDto rows, which point back to their grant through EntitlementId. The
 * edit payload keeps only ids, count and two dates.
 */
using System;
using System.Text.Json.Serialization;
using BrameVel.LicenseServer.Core.DTOs.Admin.General;
using BrameVel.LicenseServer.Core.DTOs.Admin.License;
using TypeGen.Core.TypeAnnotations;

namespace BrameVel.LicenseServer.Core.DTOs.Admin.Entitlement
{
	/// <summary>
	/// Lightweight account entitlement DTO for account listing or dashboards.
	/// </summary>
	[ExportTsInterface(OutputDir = "../com.bramevel.licenseserver.client/src/gen/dtos/admin/entitlement")]
	public class AccountEntitlementDto
	{
		public Guid Id { get; set; }
		public Guid AccountId { get; set; }
		public Guid LicenseId { get; set; }
		public string AccountName { get; set; }
		public string LicenseName { get; set; }
		public LicenseType LicenseType { get; set; }
		public int Count { get; set; }
		/// <summary>
		/// The dates are DateTimeOffset here but DateTime in AccountEntitlementEditDto, so the edit
		/// payload carries no UTC offset.
		/// </summary>
		public DateTimeOffset? StartDate { get; set; }
		public DateTimeOffset? EndDate { get; set; }
		public DateTimeOffset? OverrideEndDate { get; set; }
		public bool IsManual { get; set; }
		public AccountComputerEntitlementDto[] ComputerEntitlements { get; set; } = [];
	}

	[ExportTsInterface(OutputDir = "../com.bramevel.licenseserver.client/src/gen/dtos/admin/entitlement")]
	public class AccountComputerEntitlementDto
	{
		public Guid Id { get; set; }
		public Guid ComputerId { get; set; }
		public Guid EntitlementId { get; set; }
		public string ComputerName { get; set; }
		public DateTimeOffset ActivatedDate { get; set; }
		public DateTimeOffset? RevokedDate { get; set; }
		public AccountUserDto User { get; set; }
	}

	/// <summary>
	/// Minimal payload for creating/updating an account license grant.
	/// </summary>
	[ExportTsInterface(OutputDir = "../com.bramevel.licenseserver.client/src/gen/dtos/admin/entitlement")]
	public class AccountEntitlementEditDto
	{
		/// <summary>
		/// Unlike the read row, this shape has no OverrideEndDate or IsManual, so those values
		/// cannot be sent through it.
		/// </summary>
		public Guid? Id { get; set; }
		public Guid AccountId { get; set; }
		public Guid LicenseId { get; set; }
		public int Count { get; set; }
		public DateTime? StartDate { get; set; }
		public DateTime? EndDate { get; set; }
	}
}
