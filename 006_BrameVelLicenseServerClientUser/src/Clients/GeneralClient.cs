using System.Threading;
using System.Threading.Tasks;
using Microsoft.Extensions.Logging;
using BrameVel.LicenseServer.Client.Core.Authentication;
using BrameVel.LicenseServer.Client.Core.Http;
using BrameVel.LicenseServer.Core.REST;

namespace BrameVel.LicenseServer.Client.User.Clients
{
    /// <summary>
    /// Client for general operations (claims, connection test).
    /// </summary>
    public class GeneralClient : HttpClientBase
    {
        /// <summary>
        /// Initializes a new instance of the GeneralClient class.
        /// </summary>
        /// <param name="httpClient">HTTP client.</param>
        /// <param name="authenticationProvider">Authentication provider.</param>
        /// <param name="logger">Optional logger.</param>
        public GeneralClient(HttpClient httpClient, IAuthenticationProvider authenticationProvider, ILogger? logger)
            : base(httpClient, authenticationProvider, logger)
        {
        }

        /// <summary>
        /// Gets the claims for the authenticated user.
        /// </summary>
        /// <param name="cancellationToken">Cancellation token.</param>
        /// <returns>Array of LicenseClaim objects for the authenticated user.</returns>
        public async Task<LicenseClaim[]> GetClaimsAsync(CancellationToken cancellationToken = default)
        {
            return await GetAsync<LicenseClaim[]>("api/user/General/Claims", cancellationToken);
        }

        /// <summary>
        /// Tests the connection to the user API.
        /// </summary>
        /// <param name="cancellationToken">Cancellation token.</param>
        /// <returns>Test response message.</returns>
        public async Task<string> TestAsync(CancellationToken cancellationToken = default)
        {
            return await GetAsync<string>("api/user/General/Test", cancellationToken);
        }
    }
}
