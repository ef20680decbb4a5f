/*
 * A license row with its nested consumption parameters, both exported as TypeScript interfaces.
 * The parameters use enums from the REST namespace.
 */
using System;
using System.Text.Json.Serialization;
using BrameVel.LicenseServer.Core.REST;
using TypeGen.Core.TypeAnnotations;

namespace BrameVel.LicenseServer.Core.DTOs.Admin.License
{
	/// <summary>
	/// Lightweight license DTO for licenses pages.
	/// </summary>
	[ExportTsInterface(OutputDir = "../com.bramevel.licenseserver.client/src/gen/dtos/admin/license")]
	public class LicenseDto
	{
		public Guid Id { get; set; }
		public string Name { get; set; }
		public LicenseType LicenseType { get; set; }
		public string FlexEntitlementsPackageId { get; set; }
		public LicenseConsumptionParameterDto LicenseConsumptionParameters { get; set; }
	}

	[ExportTsInterface(OutputDir = "../com.bramevel.licenseserver.client/src/gen/dtos/admin/license")]
	public class LicenseConsumptionParameterDto
	{
		public Guid Id { get; set; }

		public Guid LicenseId { get; set; }

		public int Amount { get; set; }

		/// <summary>
		/// TsType points the generated property at the enum's file. Starting from
		/// gen/dtos/admin/license, going three levels up reaches gen, and models lies below it.
		/// That matches the OutputDir on the enum itself.
		/// </summary>
		[TsType("LicenseConsumptionPerModel", "../../../models/license-consumption-per-model", null, false)]
		public LicenseConsumptionPerModel PerModel { get; set; }

		/// <summary>
		/// Defaults to Monthly on the C# side when not set.
		/// </summary>
		[TsType("LicenseConsumptionResetModel", "../../../models/license-consumption-reset-model", null, false)]
		public LicenseConsumptionResetModel ResetModel { get; set; } = LicenseConsumptionResetModel.Monthly;
	}
}
