/*
 * Error body for REST replies: a list of messages and a code.
 */
using TypeGen.Core.TypeAnnotations;

namespace BrameVel.LicenseServer.Core.REST;

[ExportTsInterface(OutputDir = "../com.bramevel.licenseserver.client/src/gen/dtos")]
public class ErrorMessage
{
    public string[] ErrorMessages { get; set; } = [];
    /// <summary>
    /// Defaults to 500 unless the caller sets another code.
    /// </summary>
    public int Code { get; set; } = 500;
}
