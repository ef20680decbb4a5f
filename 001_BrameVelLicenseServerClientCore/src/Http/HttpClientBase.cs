/*
 * Shared plumbing for typed HTTP calls to the license server. Every helper builds an
 * HttpRequestMessage and routes it through SendAsync, which applies the optional authentication
 * provider, sends the request and passes the response to HandleErrorResponseAsync. Non-success
 * statuses become typed exceptions unless they are listed in noThrowCodes, so the helpers
 * deserialize only vetted bodies. CompileQuery builds query strings that callers append to URLs.
 */
using BrameVel.LicenseServer.Client.Core.Authentication;
using BrameVel.LicenseServer.Client.Core.Exceptions;
using Microsoft.Extensions.Logging;
using System.Net.Http.Json;
using System.Text.Json;

namespace BrameVel.LicenseServer.Client.Core.Http;

public abstract class HttpClientBase
{
    protected readonly HttpClient HttpClient;
    protected readonly IAuthenticationProvider? AuthenticationProvider;
    protected readonly ILogger? Logger;
    /// <summary>
    /// Writes camel-case names and matches case-insensitively on read, so a JSON property
    /// licenseKey binds to LicenseKey.
    /// </summary>
    protected readonly JsonSerializerOptions JsonOptions;
    
    protected HttpClientBase(HttpClient httpClient, IAuthenticationProvider? authenticationProvider, ILogger? logger)
    {
        HttpClient = httpClient ?? throw new ArgumentNullException(nameof(httpClient));
        AuthenticationProvider = authenticationProvider;
        Logger = logger;
        
        JsonOptions = new JsonSerializerOptions
        {
            PropertyNameCaseInsensitive = true,
            PropertyNamingPolicy = JsonNamingPolicy.CamelCase
        };
    }
    
    protected async Task<HttpResponseMessage> SendAsync(HttpRequestMessage request, CancellationToken cancellationToken = default)
    {
        // An empty array means every non-success status throws.
        return await SendAsync(request, [], cancellationToken);
    }
    
    protected async Task<HttpResponseMessage> SendAsync(HttpRequestMessage request, int[] noThrowCodes, CancellationToken cancellationToken = default)
    {
        // Authentication runs before sending so the header goes out with the request; with no
        // provider, requests are sent without credentials.
        if (AuthenticationProvider != null)
        {
            await AuthenticationProvider.AuthenticateRequestAsync(request, cancellationToken);
        }
        
        Logger?.LogDebug("Sending {Method} request to {Uri}", request.Method, request.RequestUri);
        
        var response = await HttpClient.SendAsync(request, cancellationToken);
        
        // Throws here for any non-success status not listed in noThrowCodes; a listed status comes
        // back to the caller as an ordinary response.
        await HandleErrorResponseAsync(response, noThrowCodes);
        
        return response;
    }
    
    protected async Task<T?> GetAsync<T>(string url, CancellationToken cancellationToken = default)
    {
        return await GetAsync<T>(url, [], cancellationToken);
    }
    
    protected async Task<T?> GetAsync<T>(string url, int[] noThrowCodes, CancellationToken cancellationToken = default)
    {
        var request = new HttpRequestMessage(HttpMethod.Get, url);
        var response = await SendAsync(request, noThrowCodes, cancellationToken);
        
        // A tolerated error status or a 204 has no body to parse, so the caller gets default: null
        // for reference types, zero for numeric types.
        if (response.IsSuccessStatusCode && response.StatusCode != System.Net.HttpStatusCode.NoContent)
        {
            return await response.Content.ReadFromJsonAsync<T>(JsonOptions, cancellationToken);
        }
        
        return default;
    }
    
    protected async Task<HttpResponseMessage> GetAsync(string url, CancellationToken cancellationToken = default)
    {
        var request = new HttpRequestMessage(HttpMethod.Get, url);
        return await SendAsync(request, cancellationToken);
    }
    
    protected async Task<TResponse?> PostAsync<TRequest, TResponse>(string url, TRequest body, CancellationToken cancellationToken = default)
    {
        var request = new HttpRequestMessage(HttpMethod.Post, url)
        {
            Content = JsonContent.Create(body, options: JsonOptions)
        };
        
        var response = await SendAsync(request, cancellationToken);
        // Reached only with a success status, because this overload passes no no-throw codes to
        // SendAsync.
        return await response.Content.ReadFromJsonAsync<TResponse>(JsonOptions, cancellationToken);
    }
    
    protected async Task<TResponse?> PutAsync<TResponse>(string url, CancellationToken cancellationToken = default)
    {
        var request = new HttpRequestMessage(HttpMethod.Put, url);
        var response = await SendAsync(request, cancellationToken);
        return await response.Content.ReadFromJsonAsync<TResponse>(JsonOptions, cancellationToken);
    }

    protected async Task<HttpResponseMessage> PutAsync(string url, CancellationToken cancellationToken = default)
    {
        var request = new HttpRequestMessage(HttpMethod.Put, url);
        return await SendAsync(request, cancellationToken);
    }

    protected async Task<TResponse?> PutAsync<TRequest, TResponse>(string url, TRequest body, CancellationToken cancellationToken = default)
    {
        var request = new HttpRequestMessage(HttpMethod.Put, url)
        {
            Content = JsonContent.Create(body, options: JsonOptions)
        };
        
        var response = await SendAsync(request, cancellationToken);
        return await response.Content.ReadFromJsonAsync<TResponse>(JsonOptions, cancellationToken);
    }
    
    protected async Task DeleteAsync(string url, CancellationToken cancellationToken = default)
    {
        var request = new HttpRequestMessage(HttpMethod.Delete, url);
        await SendAsync(request, cancellationToken);
    }
    
    private async Task HandleErrorResponseAsync(HttpResponseMessage response, params int[] noThrowCodes)
    {
        if (response.IsSuccessStatusCode)
        {
            return;
        }
        
        var statusCode = (int)response.StatusCode;
        // The body is read before the no-throw check, so it is logged for every failure, including
        // tolerated ones.
        var content = await response.Content.ReadAsStringAsync();
        
        Logger?.LogError("HTTP {StatusCode} error: {Content}", statusCode, content);
        
        // For example, with noThrowCodes [404], a 404 returns after logging, while a 500 still
        // throws.
        if (noThrowCodes.Contains(statusCode))
        {
            return;
        }
        
        switch (statusCode)
        {
            case 401:
            case 403:
                // Both 401 and 403 map to AuthenticationException, which keeps the numeric code so
                // callers can tell the two apart.
                throw new AuthenticationException($"Authentication failed: {content}", statusCode);
                
            case 404:
                // The raw response body becomes the message, and ResourceType and ResourceId stay
                // null.
                throw new ResourceNotFoundException(content);
                
            default:
                throw new LicenseServerException($"Server returned {statusCode}: {content}", statusCode);
        }
    }

    /// <summary>
    /// Filters, encodes and joins pairs, dropping any pair with a blank key or value and
    /// URL-encoding only the values. For example, [("page","2"),("q","a b"),("x","")] gives
    /// ?page=2&amp;q=a+b, because HttpUtility.UrlEncode turns a space into +.
    /// </summary>
    protected static string CompileQuery(List<KeyValuePair<string, string>> queryParameters)
    {
        // Compile the query
        if (queryParameters.Count > 0)
        {
            var queryStrings = queryParameters
                .Where(s => !string.IsNullOrWhiteSpace(s.Key) && !string.IsNullOrWhiteSpace(s.Value))
                .Select(s => s.Key + "=" + System.Web.HttpUtility.UrlEncode(s.Value))
                .ToArray();

            // Every pair may have been filtered out, and in that case no lone ? is returned.
            if (queryStrings.Length > 0)
            {
                return "?" + string.Join("&", queryStrings);
            }
        }

        // An empty result lets callers append the query to a URL without checking first.
        return string.Empty;
    }
}
