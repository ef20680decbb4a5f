/*
 * Version details of a key, and a response listing one key's versions.
 */
namespace BrameVel.LicenseServer.Core.REST;

public class KeyVersionInfo
{
    public Guid Id { get; set; }
    public string Version { get; set; }
    public string FriendlyVersion { get; set; }
    public DateTimeOffset BuildDate { get; set; }
}

public class KeyVersionsResponse
{
    public Guid KeyId { get; set; }
    /// <summary>
    /// Starts empty, so a key without versions yields [] rather than null.
    /// </summary>
    public KeyVersionInfo[] Versions { get; set; } = [];
}
