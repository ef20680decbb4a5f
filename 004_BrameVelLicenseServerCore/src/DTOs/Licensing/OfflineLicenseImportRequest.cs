/*
 * Request bodies for importing an offline license from Base64 hardware data and for regenerating
 * one with a new expiry.
 */
using TypeGen.Core.TypeAnnotations;

namespace BrameVel.LicenseServer.Core.DTOs.Licensing;

[ExportTsClass(OutputDir = "../com.bramevel.licenseserver.client/src/gen/dtos/licensing")]
public class OfflineLicenseImportRequest
{
    [TsDefaultValue("''")]
    public string HardwareDataBase64 { get; set; }
    [TsDefaultValue("crypto.randomUUID()")]
    public Guid EntitlementId { get; set; }
    [TsDefaultValue("crypto.randomUUID()")]
    public Guid AccountUserId { get; set; }
    [TsDefaultValue("new Date()")]
    public DateTime ExpirationDate { get; set; }
}

[ExportTsClass(OutputDir = "../com.bramevel.licenseserver.client/src/gen/dtos/licensing")]
public class OfflineLicenseRegenerateRequest
{
    [TsDefaultValue("new Date()")]
    public DateTime ExpirationDate { get; set; }
    /// <summary>
    /// Nullable; it is the only member of these two classes without a TypeScript default.
    /// </summary>
    public Guid? KeyId { get; set; }
}
