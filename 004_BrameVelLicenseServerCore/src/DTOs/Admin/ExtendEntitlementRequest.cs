/*
 * Request body for extending an entitlement by a number of days.
 */
using TypeGen.Core.TypeAnnotations;

namespace BrameVel.LicenseServer.Core.DTOs.Admin;

[ExportTsClass(OutputDir = "../com.bramevel.licenseserver.client/src/gen/dtos/admin")]
public class ExtendEntitlementRequest
{
    /// <summary>
    /// Stays 5 when the caller does not set it.
    /// </summary>
    public int Days { get; set; } = 5;
}
