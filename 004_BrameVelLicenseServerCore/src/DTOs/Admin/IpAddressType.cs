/*
 * IP address family with fixed numeric values, exported as a TypeScript enum.
 */
using System.Text.Json.Serialization;
using TypeGen.Core.TypeAnnotations;

namespace BrameVel.LicenseServer.Core.DTOs.Admin
{
	[ExportTsEnum(OutputDir = "../com.bramevel.licenseserver.client/src/gen/models")]
	public enum IpAddressType
	{
		IPv4 = 0,
		IPv6 = 1
	}
}
