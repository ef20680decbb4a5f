/*
 * One row of a version histogram: a display version, its raw string and how many computers report
 * it.
 */
using TypeGen.Core.TypeAnnotations;

namespace BrameVel.LicenseServer.Core.DTOs;


[ExportTsClass(OutputDir = "../com.bramevel.licenseserver.client/src/gen/dtos/dashboard")]
public class ComputerVersionDistributionDto
{
    [TsDefaultValue("''")]
    public string Version { get; set; }


    [TsDefaultValue("''")]
    public string RawVersion { get; set; }

    [TsDefaultValue("0")]
    public int Count { get; set; }
}
