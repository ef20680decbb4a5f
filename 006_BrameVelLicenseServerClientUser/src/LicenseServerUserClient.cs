using System;
using System.Net.Http;
using System.Net.Http.Headers;
using Microsoft.Extensions.Logging;
using BrameVel.LicenseServer.Client.Core.Authentication;
using BrameVel.LicenseServer.Client.User.Clients;
using BrameVel.LicenseServer.Client.User.Context;
using BrameVel.LicenseServer.Client.User.Options;

namespace BrameVel.LicenseServer.Client.User
{
    /// <summary>
    /// User-scoped client for accessing Licensing and Rendering APIs.
    /// This client is for interactive users authenticating via OAuth.
    /// Automatically fetches and caches user context (AccountId, UserId) on first use.
    /// </summary>
    public class LicenseServerUserClient : IDisposable
    {
        private readonly HttpClient _httpClient;
        private readonly bool _disposeHttpClient;
        private readonly UserContextManager _contextManager;

        /// <summary>
        /// General operations client (claims, auth status).
        /// </summary>
        public GeneralClient General { get; }

        /// <summary>
        /// Licensing client (most common operations).
        /// </summary>
        public LicensingClient Licensing { get; }

        /// <summary>
        /// Rendering client.
        /// </summary>
        public RenderingClient Rendering { get; }

        /// <summary>
        /// Gets the user context manager (AccountId, UserId, etc.).
        /// </summary>
        public UserContextManager ContextManager => _contextManager;

        /// <summary>
        /// Initializes a new instance of the LicenseServerUserClient class.
        /// </summary>
        /// <param name="options">Client configuration options.</param>
        /// <param name="logger">Optional logger.</param>
        public LicenseServerUserClient(LicenseServerUserClientOptions options, ILogger? logger = null)
        {
            if (options == null)
                throw new ArgumentNullException(nameof(options));

            if (string.IsNullOrWhiteSpace(options.BaseUrl))
                throw new ArgumentException("BaseUrl is required", nameof(options));

            if (options.AuthenticationProvider == null)
                throw new ArgumentException("AuthenticationProvider is required", nameof(options));

            _httpClient = new HttpClient { BaseAddress = new Uri(options.BaseUrl), Timeout = TimeSpan.FromSeconds(options.TimeoutSeconds) };
            _disposeHttpClient = true;

            _contextManager = new UserContextManager(
                _httpClient,
                options.AuthenticationProvider,
                logger,
                TimeSpan.FromMinutes(options.ContextCacheDurationMinutes));

            General = new GeneralClient(_httpClient, options.AuthenticationProvider, logger);
            Licensing = new LicensingClient(_httpClient, options.AuthenticationProvider, _contextManager, logger);
            Rendering = new RenderingClient(_httpClient, options.AuthenticationProvider, _contextManager, logger);
        }

        /// <summary>
        /// Initializes a new instance of the LicenseServerUserClient class with a base URL and bearer token.
        /// </summary>
        /// <param name="baseUrl">Base URL of the LicenseServer.</param>
        /// <param name="bearerToken">Bearer token for authentication.</param>
        /// <param name="logger">Optional logger.</param>
        public LicenseServerUserClient(string baseUrl, string bearerToken, ILogger? logger = null)
            : this(new LicenseServerUserClientOptions
            {
                BaseUrl = baseUrl,
                AuthenticationProvider = new BearerTokenAuthenticationProvider(bearerToken)
            }, logger)
        {
        }

        /// <summary>
        /// Initializes a new instance of the LicenseServerUserClient class with a base URL and token provider function.
        /// </summary>
        /// <param name="baseUrl">Base URL of the LicenseServer.</param>
        /// <param name="tokenProvider">Function that provides the Bearer token asynchronously.</param>
        /// <param name="logger">Optional logger.</param>
        public LicenseServerUserClient(string baseUrl, Func<CancellationToken, Task<string?>> tokenProvider, ILogger? logger = null)
            : this(new LicenseServerUserClientOptions
            {
                BaseUrl = baseUrl,
                AuthenticationProvider = new BearerTokenAuthenticationProvider(tokenProvider)
            }, logger)
        {
        }

        /// <summary>
        /// Initializes a new instance of the LicenseServerUserClient class with an existing HttpClient.
        /// </summary>
        /// <param name="httpClient">HTTP client to use for requests.</param>
        /// <param name="authenticationProvider">Authentication provider for authenticating requests.</param>
        /// <param name="logger">Optional logger.</param>
        public LicenseServerUserClient(HttpClient httpClient, IAuthenticationProvider authenticationProvider, ILogger? logger = null)
        {
            _httpClient = httpClient ?? throw new ArgumentNullException(nameof(httpClient));
            _disposeHttpClient = false; // Caller owns the HttpClient

            if (authenticationProvider == null)
                throw new ArgumentNullException(nameof(authenticationProvider));

            _contextManager = new UserContextManager(_httpClient, authenticationProvider, logger);

            General = new GeneralClient(_httpClient, authenticationProvider, logger);
            Licensing = new LicensingClient(_httpClient, authenticationProvider, _contextManager, logger);
            Rendering = new RenderingClient(_httpClient, authenticationProvider, _contextManager, logger);
        }

        /// <summary>
        /// Disposes the client and releases resources owned by this instance.
        /// If an HttpClient was provided externally, it will not be disposed.
        /// </summary>
        public void Dispose()
        {
            if (_disposeHttpClient)
                _httpClient?.Dispose();
        }
    }
}
