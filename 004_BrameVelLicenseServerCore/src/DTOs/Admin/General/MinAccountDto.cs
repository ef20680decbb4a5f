/*
 * Minimal account reference with id, name and tags, exported as a TypeScript class under the
 * dashboard folder.
 */
using System;
using System.Text.Json.Serialization;
using TypeGen.Core.TypeAnnotations;

namespace BrameVel.LicenseServer.Core.DTOs.Admin.General
{
	[ExportTsClass(OutputDir = "../com.bramevel.licenseserver.client/src/gen/dtos/dashboard")]
	public class MinAccountDto
	{
		/// <summary>
		/// C# starts at Guid.Empty, while the TypeScript default is a random id.
		/// </summary>
		[TsDefaultValue("crypto.randomUUID()")]
		public Guid Id { get; set; } = Guid.Empty;
		[TsDefaultValue("''")]
		public string Name { get; set; }

		/// <summary>
		/// Tag names attached to this account.
		/// </summary>
		[TsDefaultValue("[]")]
		public string[] Tags { get; set; } = [];
	}
}
