/*
 * A key with its versions, and a response wrapping all keys.
 */
namespace BrameVel.LicenseServer.Core.REST;

public class KeyInfo
{
    public Guid Id { get; set; }

    public KeyVersionInfo[] Versions { get; set; } = [];
}


public class AllKeysResponse
{
    public KeyInfo[] Keys { get; set; } = [];
}
