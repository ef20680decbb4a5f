/*
 * Claims as type/value string pairs inside a response that defaults to an empty array.
 */
namespace BrameVel.LicenseServer.Core.REST;

public class LicenseClaimsResponse
{
    public LicenseClaim[] Claims { get; set; } = Array.Empty<LicenseClaim>();
}

public class LicenseClaim
{
    public string Type { get; set; }
    public string Value { get; set; }
}
