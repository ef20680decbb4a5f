/*
 * Account categories with fixed numeric values, exported as a TypeScript enum.
 */
using TypeGen.Core.TypeAnnotations;

namespace BrameVel.LicenseServer.Core.DTOs.Admin.Account
{
	[ExportTsEnum(OutputDir = "../com.bramevel.licenseserver.client/src/gen/models")]
	public enum AccountType
	{
		Normal = 0,
		Internal = 1,
		Manual = 2,
		Partner = 3
	}
}
