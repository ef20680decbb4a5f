/*
 * Contract for attaching credentials to an outgoing request and for reading the current credential
 * value.
 */
namespace BrameVel.LicenseServer.Client.Core.Authentication;

public interface IAuthenticationProvider
{
    Task AuthenticateRequestAsync(HttpRequestMessage request, CancellationToken cancellationToken = default);
    Task<string> GetTokenAsync(CancellationToken cancellationToken = default);
}
