/*
 * Kinds of license with fixed numeric values, exported as a TypeScript enum.
 */
using TypeGen.Core.TypeAnnotations;

namespace BrameVel.LicenseServer.Core.DTOs.Admin.License
{
	[ExportTsEnum(OutputDir = "../com.bramevel.licenseserver.client/src/gen/models")]
	public enum LicenseType
	{
		Product = 0,
		AddOn = 1,
		Seat = 2
	}
}
