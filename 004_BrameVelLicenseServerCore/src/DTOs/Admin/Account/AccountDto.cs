/*
 * Defines the admin account read model and two edit payloads, all annotated with TypeScript export
 * metadata. AccountDto is exported as a class with TypeScript default expressions on most of its
 * properties. The two edit shapes are exported as interfaces and carry only the fields they
 * declare, with no defaults.
 */
using System;
using System.Text.Json.Serialization;
using TypeGen.Core.TypeAnnotations;

namespace BrameVel.LicenseServer.Core.DTOs.Admin.Account
{
	[ExportTsClass(OutputDir = "../com.bramevel.licenseserver.client/src/gen/dtos/admin/account")]
	public class AccountDto
	{
		/// <summary>
		/// The TypeScript default generates a fresh id, whereas the C# property starts at
		/// Guid.Empty.
		/// </summary>
		[TsDefaultValue("crypto.randomUUID()")]
		public Guid Id { get; set; }
		public string? ExternalId { get; set; }
		public string? AccountNumber { get; set; }
		[TsDefaultValue("''")]
		public string Name { get; set; }
		[TsDefaultValue("AccountType.Normal")]
		public AccountType AccountType { get; set; }
		public DateTimeOffset? LastUpdate { get; set; }
		[TsDefaultValue("0")]
		public int LicenseCount { get; set; }
		[TsDefaultValue("0")]
		public int LicensesUsed { get; set; }
		public int? ExpirationOverride { get; set; }
		[TsDefaultValue("false")]
		public bool IsBlocked { get; set; }
		/// <summary>
		/// The arrays start empty, so a newly built instance has no null collections until one is
		/// assigned.
		/// </summary>
		public string[] Licenses { get; set; } = [];
		public string[] AddOns { get; set; } = [];
		[TsDefaultValue("[]")]
		public string[] Tags { get; set; } = [];
	}
	/// <summary>
	/// Holds only a subset of AccountDto: the name, counts, blocked flag and collections are not
	/// part of it.
	/// </summary>
	[ExportTsInterface(OutputDir = "../com.bramevel.licenseserver.client/src/gen/dtos/admin/account")]
	public class AccountEditDto
	{
		public Guid Id { get; set; }
		public string? ExternalId { get; set; }
		public string? AccountNumber { get; set; }
		public AccountType AccountType { get; set; }
		public int? ExpirationOverride { get; set; }
	}

	[ExportTsInterface(OutputDir = "../com.bramevel.licenseserver.client/src/gen/dtos/admin/account")]
	public class AccountUserEditDto
	{
		public Guid? Id { get; set; }
		public Guid AccountId { get; set; }
		public string Email { get; set; }
		public string FirstName { get; set; }
		public string LastName { get; set; }
		public string DisplayName { get; set; }
		public Guid[] Roles { get; set; } = [];
	}
}
