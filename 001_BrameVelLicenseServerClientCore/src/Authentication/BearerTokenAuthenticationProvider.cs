/*
 * Sets a Bearer Authorization header on each request, using a token fixed at construction or one
 * fetched through a caller-supplied async delegate. Both constructors fill _tokenProvider, but
 * only the string constructor sets _fixedToken. GetTokenAsync checks _fixedToken first, so a fixed
 * token never goes through the delegate.
 */
using System.Net.Http.Headers;

namespace BrameVel.LicenseServer.Client.Core.Authentication;

public class BearerTokenAuthenticationProvider : IAuthenticationProvider
{
    private readonly Func<CancellationToken, Task<string>> _tokenProvider;
    /// <summary>
    /// Non-null only when the object is built from a string; null selects the delegate path in
    /// GetTokenAsync.
    /// </summary>
    private readonly string? _fixedToken;
    
    public BearerTokenAuthenticationProvider(string token)
    {
        if (string.IsNullOrWhiteSpace(token))
        {
            throw new ArgumentException("Token cannot be null or empty", nameof(token));
        }
        
        _fixedToken = token;
        _tokenProvider = _ => Task.FromResult(token);
    }
    
    public BearerTokenAuthenticationProvider(Func<CancellationToken, Task<string>> tokenProvider)
    {
        _tokenProvider = tokenProvider ?? throw new ArgumentNullException(nameof(tokenProvider));
    }
    
    public async Task AuthenticateRequestAsync(HttpRequestMessage request, CancellationToken cancellationToken = default)
    {
        var token = await GetTokenAsync(cancellationToken);
        // Assigning Authorization replaces any value already on the request rather than adding a
        // second one.
        request.Headers.Authorization = new AuthenticationHeaderValue("Bearer", token);
    }
    
    public async Task<string> GetTokenAsync(CancellationToken cancellationToken = default)
    {
        // If we have a fixed token, use it
        if (_fixedToken != null)
        {
            return _fixedToken;
        }
        
        // Otherwise, ask the provider each time, so that a renewed token replaces an expired one
        return await _tokenProvider(cancellationToken);
    }
}
