using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.Json;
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
    /// Client for all licensing operations.
    /// Automatically uses context's AccountId and UserId for API calls.
    /// </summary>
    public class LicensingClient : HttpClientBase
    {
        private readonly UserContextManager _contextManager;

        public LicensingClient(
            HttpClient httpClient, 
            IAuthenticationProvider authenticationProvider,
            UserContextManager contextManager,
            ILogger? logger)
            : base(httpClient, authenticationProvider, logger)
        {
            _contextManager = contextManager ?? throw new ArgumentNullException(nameof(contextManager));
        }

        /// <summary>
        /// Gets usage availability for the current user.
        /// </summary>
        /// <param name="computerId">Optional computer ID for computer-based licensing.</param>
        /// <param name="asOf">Optional as-of date.</param>
        /// <param name="licenseIds">Optional array of license IDs to filter by.</param>
        /// <param name="cancellationToken">Cancellation token.</param>
        /// <returns>Usage availability response.</returns>
        public async Task<UsageAvailabilityResponse> GetUsageAvailabilityAsync(
            Guid? computerId = null,
            DateTime? asOf = null,
            Guid[]? licenseIds = null,
            CancellationToken cancellationToken = default)
        {
            var context = await _contextManager.GetContextAsync(cancellationToken);

            // Build query string for optional parameters
            var queryParams = new List<string>();
            
            if (computerId.HasValue)
                queryParams.Add($"computerId={computerId.Value}");
            
            if (asOf.HasValue)
                queryParams.Add($"asOf={Uri.EscapeDataString(asOf.Value.ToString("O"))}");
            
            if (licenseIds != null && licenseIds.Length > 0)
            {
                foreach (var id in licenseIds)
                    queryParams.Add($"licenseIds={id}");
            }

            var queryString = queryParams.Count > 0 ? "?" + string.Join("&", queryParams) : string.Empty;
            return await GetAsync<UsageAvailabilityResponse>($"api/user/{context.AccountId}/Licensing/Usage/Availability{queryString}", cancellationToken);
        }

        /// <summary>
        /// Consumes licensing from a specified license.
        /// Automatically includes the user's UserId from context.
        /// </summary>
        /// <param name="licenseId">ID of the license to consume from.</param>
        /// <param name="consumptionRequested">Amount to consume/activate.</param>
        /// <param name="computerId">Optional computer ID for computer-based licensing.</param>
        /// <param name="cancellationToken">Cancellation token.</param>
        /// <returns>Consumption response with success status and updated data URL.</returns>
        public async Task<ConsumptionResponse> ConsumeUsageAsync(
            Guid licenseId,
            int consumptionRequested,
            Guid? computerId = null,
            CancellationToken cancellationToken = default)
        {
            var context = await _contextManager.GetContextAsync(cancellationToken);

            var request = new ConsumptionRequest
            {
                LicenseId = licenseId,
                ConsumptionRequested = consumptionRequested,
                AccountUserId = context.UserId, // From context!
                ComputerId = computerId
            };

            return await PostAsync<ConsumptionRequest, ConsumptionResponse>($"api/user/{context.AccountId}/Licensing/Usage/Consume", request, cancellationToken);
        }

        /// <summary>
        /// Gets all available licenses.
        /// </summary>
        /// <param name="cancellationToken">Cancellation token.</param>
        /// <returns>Array of available licenses.</returns>
        public async Task<AvailableLicense[]> GetAvailableLicensesAsync(CancellationToken cancellationToken = default)
        {
            var context = await _contextManager.GetContextAsync(cancellationToken);

            return await GetAsync<AvailableLicense[]>($"api/user/{context.AccountId}/Licensing/AvailableLicenses", cancellationToken) 
                ?? Array.Empty<AvailableLicense>();
        }

        /// <summary>
        /// Gets all available add-ons.
        /// </summary>
        /// <param name="cancellation">Cancellation token.</param>
        /// <returns>A task that represents the asynchronous operation. The task result contains an array of available add-ons.</returns>
        public async Task<AvailableAddOn[]> GetAvailableAddOnsAsync(CancellationToken cancellation = default)
        {
            var context = await _contextManager.GetContextAsync(cancellation);

            return await GetAsync<AvailableAddOn[]>($"api/user/{context.AccountId}/Licensing/AvailableAddOns", cancellation) 
                ?? Array.Empty<AvailableAddOn>();
        }
        
        public async Task<AvailableBranchDto[]> GetAvailableBranches(Guid? computerId = null, CancellationToken token = default)
        {
            var context = await _contextManager.GetContextAsync(token);

            var url = $"api/user/{context.AccountId}/Licensing/AvailableBranches";

            if (computerId != null)
                url += "/" + computerId.Value;

            return await GetAsync<AvailableBranchDto[]>(url, token);
        }

        public async Task<AvailableBranchDto?> GetBranch(Guid? branchId = null, string? branchName = null,
            CancellationToken token = default)
        {
            var context = await _contextManager.GetContextAsync(token);

            var url = $"api/user/{context.AccountId}/Licensing/Branch";

            if (branchId != null)
                url += $"?branchId={branchId}";
            else
                url += "?branchName=" + System.Web.HttpUtility.UrlEncode(branchName);

            return await GetAsync<AvailableBranchDto?>(url, [404], token);
        }

        public async Task<AvailableBranchDto?> GetNextBranch(Guid? branchId = null, string? branchName = null,
            CancellationToken token = default)
        {
            var context = await _contextManager.GetContextAsync(token);

            var url = $"api/user/{context.AccountId}/Licensing/NextBranch";

            if (branchId != null)
                url += $"?branchId={branchId}";
            else
                url += "?branchName=" + System.Web.HttpUtility.UrlEncode(branchName);

            return await GetAsync<AvailableBranchDto?>(url, token);
        }
    }
}
