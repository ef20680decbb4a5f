using System.Collections.Generic;
using System.Text.Json;
using TypeGen.Core.TypeAnnotations;

namespace BrameVel.LicenseServer.Core.DTOs.Licensing;

[ExportTsInterface(OutputDir = "../com.bramevel.licenseserver.client/src/gen/dtos/admin/licensing")]
public class HardwareMatchResult
{
    /// <summary>
    /// Whether the hardware is considered a match
    /// </summary>
    public bool IsMatch { get; set; }
        
    /// <summary>
    /// Overall match score (0-100)
    /// </summary>
    public double MatchScore { get; set; }
        
    /// <summary>
    /// Components that have changed significantly
    /// </summary>
    public List<string> ChangedComponents { get; set; } = [];
        
    /// <summary>
    /// Whether this is likely a legitimate reinstall scenario
    /// </summary>
    public bool IsReinstall { get; set; }
        
    /// <summary>
    /// Reason for the match/mismatch decision
    /// </summary>
    public string Reason { get; set; } = string.Empty;
}
