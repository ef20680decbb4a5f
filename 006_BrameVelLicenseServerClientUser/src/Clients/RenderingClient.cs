using System;
using System.Threading;
using System.Threading.Tasks;
using Microsoft.Extensions.Logging;
using BrameVel.LicenseServer.Client.Core.Authentication;
using BrameVel.LicenseServer.Client.Core.Http;
using BrameVel.LicenseServer.Client.User.Context;
using BrameVel.LicenseServer.Core.REST;

namespace BrameVel.LicenseServer.Client.User.Clients
{
    /// <summary>
    /// Client for rendering-specific operations (cloud rendering, AI rendering).
    /// Automatically uses context's AccountId for API calls.
    /// </summary>
    public class RenderingClient : HttpClientBase
    {
        private readonly UserContextManager _contextManager;

        public RenderingClient(
            HttpClient httpClient, 
            IAuthenticationProvider authenticationProvider,
            UserContextManager contextManager,
            ILogger? logger)
            : base(httpClient, authenticationProvider, logger)
        {
            _contextManager = contextManager ?? throw new ArgumentNullException(nameof(contextManager));
        }

        /// <summary>
        /// Gets cloud rendering availability for a computer.
        /// </summary>
        /// <param name="computerId">Computer ID to check.</param>
        /// <param name="cancellationToken">Cancellation token.</param>
        /// <returns>Usage availability response.</returns>
        public async Task<UsageAvailabilityResponse> GetCloudRenderAvailabilityAsync(
            Guid computerId,
            CancellationToken cancellationToken = default)
        {
            var context = await _contextManager.GetContextAsync(cancellationToken);

            return await GetAsync<UsageAvailabilityResponse>($"api/user/{context.AccountId}/Licensing/Usage/Rendering/Cloud?computerId={computerId}", cancellationToken);
        }

        /// <summary>
        /// Consumes cloud rendering credits.
        /// </summary>
        /// <param name="computerId">Computer ID to consume from.</param>
        /// <param name="amount">Amount to consume.</param>
        /// <param name="cancellationToken">Cancellation token.</param>
        /// <returns>Consumption response.</returns>
        public async Task<ConsumptionResponse> ConsumeCloudRenderAsync(
            Guid computerId,
            int amount,
            CancellationToken cancellationToken = default)
        {
            var context = await _contextManager.GetContextAsync(cancellationToken);

            return await PostAsync<int, ConsumptionResponse>($"api/user/{context.AccountId}/Licensing/Usage/Rendering/Cloud/{computerId}", amount, cancellationToken);
        }

        /// <summary>
        /// Gets AI rendering availability.
        /// </summary>
        /// <param name="cancellationToken">Cancellation token.</param>
        /// <returns>Usage availability response.</returns>
        public async Task<UsageAvailabilityResponse> GetAiRenderAvailabilityAsync(CancellationToken cancellationToken = default)
        {
            var context = await _contextManager.GetContextAsync(cancellationToken);

            return await GetAsync<UsageAvailabilityResponse>($"api/user/{context.AccountId}/Licensing/Usage/Rendering/AI", cancellationToken);
        }

        /// <summary>
        /// Consumes AI rendering credits.
        /// </summary>
        /// <param name="amount">Amount to consume.</param>
        /// <param name="cancellationToken">Cancellation token.</param>
        /// <returns>Consumption response.</returns>
        public async Task<ConsumptionResponse> ConsumeAiRenderAsync(int amount = 1, CancellationToken cancellationToken = default)
        {
            var context = await _contextManager.GetContextAsync(cancellationToken);

            return await PostAsync<int, ConsumptionResponse>($"api/user/{context.AccountId}/Licensing/Usage/Rendering/AI", amount, cancellationToken);
        }
    }
}
