/*
 * Describes a computer and its license entitlements for the admin client, built from the shared
 * account, user and note DTOs. ComputerDto nests its pinned entitlement, key-value data rows and
 * entitlement rows. Each entitlement row embeds account and user summaries again, plus a smaller
 * computer summary. ComputerDataRequest holds three flags named after ComputerDto's three arrays.
 * Every type here is exported as a TypeScript interface.
 */
using System;
using System.Text.Json.Serialization;
using BrameVel.LicenseServer.Core.DTOs.Admin.General;
using BrameVel.LicenseServer.Core.DTOs.Admin.License;
using TypeGen.Core.TypeAnnotations;

namespace BrameVel.LicenseServer.Core.DTOs.Admin.Computer
{
	[ExportTsInterface(OutputDir = "../com.bramevel.licenseserver.client/src/gen/dtos/admin/computer")]
	public class ComputerDto
	{
		public Guid Id { get; set; }
		public string ComputerName { get; set; }
		public MinAccountDto Account { get; set; }
		public DateTimeOffset LicensedDate { get; set; }
		public DateTimeOffset? RevokedDate { get; set; }
		public AccountUserDto User { get; set; }
		public DateTimeOffset? LastSeen { get; set; }
		public string Version { get; set; }
		public bool DisableAutoLicenseChange { get; set; }
		public ComputerPinnedEntitlementDto PinnedEntitlement { get; set; }
		/// <summary>
		/// The collections default to empty arrays rather than null, so consumers see empty lists
		/// when nothing is filled in.
		/// </summary>
		public NoteDto[] Notes { get; set; } = [];
		public ComputerComputerDataDto[] Data { get; set; } = [];
		public ComputerEntitlementDto[] Entitlements { get; set; } = [];
	}

	[ExportTsInterface(OutputDir = "../com.bramevel.licenseserver.client/src/gen/dtos/admin/computer")]
	public class ComputerPinnedEntitlementDto
	{
		/// <summary>
		/// Identifies the pinned entitlement together with its license, and carries the license
		/// name alongside the two ids.
		/// </summary>
		public Guid EntitlementId { get; set; }
		public Guid LicenseId { get; set; }
		public string LicenseName { get; set; }
	}

	[ExportTsInterface(OutputDir = "../com.bramevel.licenseserver.client/src/gen/dtos/admin/computer")]
	public class ComputerComputerDataDto
	{
		/// <summary>
		/// One key-value pair. ComputerDto.Data is a plain array of these, so nothing in this type
		/// stops the same key from appearing twice.
		/// </summary>
		public string Key { get; set; }
		public string Value { get; set; }
	}

	[ExportTsInterface(OutputDir = "../com.bramevel.licenseserver.client/src/gen/dtos/admin/computer")]
	public class ComputerDataRequest
	{
		/// <summary>
		/// Each flag shares its name with an array on ComputerDto: Entitlements, Data and Notes.
		/// </summary>
		public bool Entitlements { get; set; }
		public bool Data { get; set; }
		public bool Notes { get; set; }
	}


	[ExportTsInterface(OutputDir = "../com.bramevel.licenseserver.client/src/gen/dtos/admin/computer")]
	public class ComputerEntitlementDto
	{
		public Guid Id { get; set; }
		public ComputerEntitlementComputerDto Computer { get; set; }
		public MinAccountDto Account { get; set; }
		public ComputerEntitlementEntitlementDto Entitlement { get; set; }
		public Guid LicenseId { get; set; }
		/// <summary>
		/// This is nullable here, unlike AccountEntitlementDto.LicenseType, so a row can carry no
		/// license type.
		/// </summary>
		public LicenseType? LicenseType { get; set; }
		public string LicenseName { get; set; }
		public Guid UserId { get; set; }
		public AccountUserDto User { get; set; }
		public DateTimeOffset ActivatedDate { get; set; }
		public DateTimeOffset? RevokedDate { get; set; }
	}

	[ExportTsInterface(OutputDir = "../com.bramevel.licenseserver.client/src/gen/dtos/admin/computer")]
	public class ComputerEntitlementEntitlementDto
	{
		public DateTimeOffset? StartDate { get; set; }
		public DateTimeOffset? EndDate { get; set; }
		public DateTimeOffset? OverrideEndDate { get; set; }
		public bool ManualEntitlement { get; set; }
	}

	[ExportTsInterface(OutputDir = "../com.bramevel.licenseserver.client/src/gen/dtos/admin/computer")]
	public class ComputerEntitlementComputerDto
	{
		public Guid Id { get; set; }
		public string Name { get; set; }
		public string Version { get; set; }
		public DateTimeOffset? LastCheckin { get; set; }
		public AccountUserDto User { get; set; }
	}
}
