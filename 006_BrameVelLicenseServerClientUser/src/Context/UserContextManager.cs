/*
 * Fetches the authenticated user's claims from the server, turns them into a UserContext and
 * caches it for a set duration. GetContextAsync returns the cached context while it is younger
 * than that duration; otherwise it takes a single-slot semaphore and reloads through
 * FetchContextAsync. RefreshContextAsync reloads unconditionally under the same lock. The lock
 * serializes reloads, so concurrent callers that all miss the cache cause only one server request.
 * FetchContextAsync authenticates its own request before sending it.
 */
using System;
using System.Linq;
using System.Net.Http;
using System.Net.Http.Json;
using System.Threading;
using System.Threading.Tasks;
using System.Text.Json;
using Microsoft.Extensions.Logging;
using BrameVel.LicenseServer.Client.Core.Authentication;
using BrameVel.LicenseServer.Core.REST;

namespace BrameVel.LicenseServer.Client.User.Context
{
    /// <summary>
    /// Manages user context retrieval and caching from the token.
    /// </summary>
    public class UserContextManager
    {
        private readonly HttpClient _httpClient;
        private readonly IAuthenticationProvider _authenticationProvider;
        private readonly ILogger? _logger;
        private readonly JsonSerializerOptions _jsonOptions;
        /// <summary>
        /// Null until the first successful fetch, and replaced as a whole on each reload.
        /// </summary>
        private UserContext? _cachedContext;
        private readonly TimeSpan _cacheDuration;
        private readonly SemaphoreSlim _lock = new(1, 1);

        /// <summary>
        /// Initializes a new instance of the UserContextManager class.
        /// </summary>
        /// <param name="httpClient">HTTP client for making requests to the server.</param>
        /// <param name="authenticationProvider">Authentication provider for authenticating requests.</param>
        /// <param name="logger">Optional logger.</param>
        /// <param name="cacheDuration">Duration to cache the context (default: 5 minutes).</param>
        public UserContextManager(
            HttpClient httpClient,
            IAuthenticationProvider authenticationProvider,
            ILogger? logger,
            TimeSpan? cacheDuration = null)
        {
            _httpClient = httpClient ?? throw new ArgumentNullException(nameof(httpClient));
            _authenticationProvider = authenticationProvider ?? throw new ArgumentNullException(nameof(authenticationProvider));
            _logger = logger;
            // With a zero duration (ContextCacheDurationMinutes = 0), the age is never less than
            // zero, so every GetContextAsync call fetches again.
            _cacheDuration = cacheDuration ?? TimeSpan.FromMinutes(5);
            // Case-insensitive matching lets claim JSON bind to LicenseClaim whether its property
            // names are camel-cased or not.
            _jsonOptions = new JsonSerializerOptions
            {
                PropertyNameCaseInsensitive = true,
                PropertyNamingPolicy = JsonNamingPolicy.CamelCase
            };
        }

        /// <summary>
        /// Gets the current user context by fetching claims from the server.
        /// Context is cached for the configured duration.
        /// </summary>
        public async Task<UserContext> GetContextAsync(CancellationToken cancellationToken = default)
        {
            // Return cached context if still valid
            if (_cachedContext != null && DateTimeOffset.UtcNow - _cachedContext.LoadedAt < _cacheDuration)
            {
                return _cachedContext;
            }

            // The first check runs without the lock so that cache hits stay cheap. If WaitAsync is
            // cancelled, it throws before the try block, so Release is never called for a slot
            // that was not taken.
            await _lock.WaitAsync(cancellationToken);
            try
            {
                // Double-check cache after acquiring lock
                if (_cachedContext != null && DateTimeOffset.UtcNow - _cachedContext.LoadedAt < _cacheDuration)
                {
                    return _cachedContext;
                }

                // If FetchContextAsync throws, the previous cached context stays in place and the
                // exception propagates; the finally block still frees the lock.
                _cachedContext = await FetchContextAsync(cancellationToken);
                return _cachedContext;
            }
            finally
            {
                _lock.Release();
            }
        }

        /// <summary>
        /// Force refresh of user context from the server.
        /// </summary>
        public async Task<UserContext> RefreshContextAsync(CancellationToken cancellationToken = default)
        {
            // Skips the age check but still waits on the lock, so it never runs at the same time
            // as a reload from GetContextAsync.
            await _lock.WaitAsync(cancellationToken);
            try
            {
                _cachedContext = await FetchContextAsync(cancellationToken);
                return _cachedContext;
            }
            finally
            {
                _lock.Release();
            }
        }

        /// <summary>
        /// Fetches user context from the General/Claims endpoint.
        /// </summary>
        private async Task<UserContext> FetchContextAsync(CancellationToken cancellationToken)
        {
            _logger?.LogDebug("Fetching user context from /api/user/General/Claims");

            // The relative path is resolved against the HttpClient's BaseAddress.
            using var request = new HttpRequestMessage(HttpMethod.Get, "api/user/General/Claims");
            
            // Authenticate the request
            await _authenticationProvider.AuthenticateRequestAsync(request, cancellationToken);

            using var response = await _httpClient.SendAsync(request, cancellationToken);
            // Any non-success status throws here, so nothing is cached.
            response.EnsureSuccessStatusCode();

            var claims = await response.Content.ReadFromJsonAsync<LicenseClaim[]>(_jsonOptions, cancellationToken);
            // A JSON null and an empty array both count as failure.
            if (claims == null || claims.Length == 0)
            {
                throw new InvalidOperationException("No claims returned from server");
            }


            // Claims that share a type are merged: blank values are dropped and the rest are
            // joined with CRLF. For example, two "role" claims "a" and "b" become "a\r\nb". A type
            // whose values are all blank maps to an empty string.
            var claimDict = claims.GroupBy(s => s.Type).ToDictionary(c => c.Key, c => string.Join("\r\n", c.Select(s => s.Value).Where(s => !string.IsNullOrWhiteSpace(s))));

            // Extract all claims into a dictionary
            var context = new UserContext
            {
                LoadedAt = DateTimeOffset.UtcNow,
                Claims = claimDict
            };

            // Extract well-known claims
            if (claimDict.TryGetValue("int_account_user_id", out var userIdValue))
            {
                // Guid.Parse throws if the value is blank or is several values joined together. If
                // the claim is absent, UserId stays Guid.Empty.
                context.UserId = Guid.Parse(userIdValue);
            }

            if (claimDict.TryGetValue("int_account_id", out var accountIdValue))
            {
                // If the claim is absent, AccountId stays Guid.Empty, and that value then appears
                // in every account-scoped URL the licensing and rendering clients build.
                context.AccountId = Guid.Parse(accountIdValue);
            }

            if (claimDict.TryGetValue("email", out var emailValue))
            {
                context.Email = emailValue;
            }

            if (claimDict.TryGetValue("name", out var nameValue))
            {
                context.Name = nameValue;
            }

            if (claimDict.TryGetValue("int_account_name", out var accountNameValue))
            {
                context.AccountName = accountNameValue;
            }

            _logger?.LogInformation("User context loaded: UserId={UserId}, AccountId={AccountId}", context.UserId, context.AccountId);

            return context;
        }
    }
}
