/*
 * License document serialized to JSON with fixed lower-camel property names, binding an account,
 * product and add-ons, one computer, one user and a hardware fingerprint map to a creation and
 * expiration date, along with a signature string.
 */
using System.Text.Json.Serialization;

namespace BrameVel.LicenseServer.Core.License;

public class LicenseFile
{
    /// <summary>
    /// Explicit names keep the JSON keys the same whatever naming policy the serializer options
    /// use.
    /// </summary>
    [JsonPropertyName("accountId")]
    public string AccountId { get; set; }

    [JsonPropertyName("accountName")] 
    public string AccountName { get; set; }

    [JsonPropertyName("creationDate")]
    public DateTime CreationDate { get; set; }


    [JsonPropertyName("expirationDate")]
    public DateTime ExpirationDate { get; set; }

    [JsonPropertyName("product")]
    public string Product { get; set; }

    [JsonPropertyName("addons")]
    public List<string> Addons { get; set; } = [];

    [JsonPropertyName("computerId")]
    public string ComputerId { get; set; }

    [JsonPropertyName("computerName")]
    public string ComputerName { get; set; }

    [JsonPropertyName("userId")]
    public string UserId { get; set; }

    [JsonPropertyName("userEmail")]
    public string UserEmail { get; set; }

    [JsonPropertyName("hardwareFingerprint")]
    public Dictionary<string, string> HardwareFingerprint { get; set; } = [];

    [JsonPropertyName("signature")]
    public string Signature { get; set; }
}
