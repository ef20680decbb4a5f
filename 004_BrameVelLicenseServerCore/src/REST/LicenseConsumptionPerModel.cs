/*
 * Consumption-per choices Account, User or Computer, with fixed numeric values, exported as a
 * TypeScript enum.
 */
using System.Text.Json.Serialization;
using TypeGen.Core.TypeAnnotations;

namespace BrameVel.LicenseServer.Core.REST
{
	[ExportTsEnum(OutputDir = "../com.bramevel.licenseserver.client/src/gen/models")]
	public enum LicenseConsumptionPerModel
	{
		Account = 0,
		User = 1,
		Computer = 2
	}
}
