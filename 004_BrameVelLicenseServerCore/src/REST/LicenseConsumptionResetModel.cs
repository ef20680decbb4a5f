/*
 * Reset periods from Daily to Yearly with fixed values; LicenseConsumptionParameterDto defaults to
 * Monthly.
 */
using System.Text.Json.Serialization;
using TypeGen.Core.TypeAnnotations;

namespace BrameVel.LicenseServer.Core.REST
{
	[ExportTsEnum(OutputDir = "../com.bramevel.licenseserver.client/src/gen/models")]
	public enum LicenseConsumptionResetModel
	{
		Daily = 0,
		Weekly = 1,
		Monthly = 2,
		Yearly = 3
	}
}
