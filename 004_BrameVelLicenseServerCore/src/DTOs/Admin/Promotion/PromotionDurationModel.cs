/*
 * Duration models for a promotion with fixed numeric values, exported as a TypeScript enum.
 */
using TypeGen.Core.TypeAnnotations;

namespace BrameVel.LicenseServer.Core.DTOs.Admin.Promotion
{
	[ExportTsEnum(OutputDir = "../com.bramevel.licenseserver.client/src/gen/models")]
	public enum PromotionDurationModel
	{
		FixedDuration = 0,
		SharedEndDate = 1,
		Perpetual = 2
	}
}
