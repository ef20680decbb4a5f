/*
 * One recorded hardware fingerprint of a machine, with its raw hardware JSON and active, flagged
 * and fraud-note status.
 */
using TypeGen.Core.TypeAnnotations;

namespace BrameVel.LicenseServer.Core.DTOs.Fraud;

[ExportTsInterface(OutputDir = "../com.bramevel.licenseserver.client/src/gen/dtos/admin/fraud")]
public class HardwareChangeEvent
{
    public DateTimeOffset Date { get; set; }
    public string FingerprintHash { get; set; }
    public string HardwareJson { get; set; }
    public bool IsActive { get; set; }
    public bool IsFlagged { get; set; }
    public string? FraudNotes { get; set; }
}
