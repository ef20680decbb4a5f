/*
 * Minimal external account reference: an external string id, a name and an account number.
 */
using System.Text.Json;
using TypeGen.Core.TypeAnnotations;

namespace BrameVel.LicenseServer.Core.DTOs.Licensing;

[ExportTsInterface(OutputDir = "../com.bramevel.licenseserver.client/src/gen/dtos/admin/licensing")]
public class ExternalAccountDto
{
    public string Id { get; set; }
    public string Name { get; set; }
    public string AccountNumber { get; set; }
}
