/*
 * Shapes an account's user, with its role assignments, for the admin client; both types are
 * exported as TypeScript interfaces.
 */
using System;
using System.Text.Json.Serialization;
using TypeGen.Core.TypeAnnotations;

namespace BrameVel.LicenseServer.Core.DTOs.Admin.General
{
	[ExportTsInterface(OutputDir = "../com.bramevel.licenseserver.client/src/gen/dtos/admin/general")]
	public class AccountUserDto
	{
		public Guid Id { get; set; }
		public Guid AccountId { get; set; }
		public string ExternalId { get; set; }
		public string DisplayName { get; set; }
		public string FirstName { get; set; }
		public string LastName { get; set; }
		public string AccountName { get; set; }
		public string Email { get; set; }
		public AccountUserRoleDto[] Roles { get; set; } = [];
	}

	[ExportTsInterface(OutputDir = "../com.bramevel.licenseserver.client/src/gen/dtos/admin/general")]
	public class AccountUserRoleDto
	{
		/// <summary>
		/// Each row links one user to one role through UserId and RoleId, with its own Id and the
		/// Role and Description text.
		/// </summary>
		public Guid Id { get; set; }
		public Guid RoleId { get; set; }
		public Guid UserId { get; set; }
		public string Role { get; set; }
		public string Description { get; set; }
	}
}
