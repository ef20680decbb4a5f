/*
 * Attaches a fixed API key to outgoing requests. The key is checked once at construction and then
 * added unchanged as an X-API-Key header on each request, and GetTokenAsync hands back the same
 * key.
 */
namespace BrameVel.LicenseServer.Client.Core.Authentication;

public class ApiKeyAuthenticationProvider : IAuthenticationProvider
{
    private readonly string _apiKey;
    
    public ApiKeyAuthenticationProvider(string apiKey)
    {
        if (string.IsNullOrWhiteSpace(apiKey))
        {
            throw new ArgumentException("API key cannot be null or empty", nameof(apiKey));
        }
        
        _apiKey = apiKey;
    }
    
    public Task AuthenticateRequestAsync(HttpRequestMessage request, CancellationToken cancellationToken = default)
    {
        request.Headers.Add("X-API-Key", _apiKey);
        // Completes synchronously, because the key is already in memory and no I/O is needed.
        return Task.CompletedTask;
    }
    
    public Task<string> GetTokenAsync(CancellationToken cancellationToken = default)
    {
        return Task.FromResult(_apiKey);
    }
}
