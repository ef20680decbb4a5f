using BrameVel.LicenseServer.Client.Core.Authentication;

namespace BrameVel.LicenseServer.Client.User.Options
{
    /// <summary>
    /// Configuration options for the LicenseServerUserClient.
    /// </summary>
    public class LicenseServerUserClientOptions
    {
        /// <summary>
        /// Base URL of the LicenseServer API.
        /// Example: "https://licenseserver.example.com"
        /// </summary>
        public string BaseUrl { get; set; } = null!;

        /// <summary>
        /// Authentication provider for authenticating requests.
        /// </summary>
        public IAuthenticationProvider AuthenticationProvider { get; set; } = null!;

        /// <summary>
        /// Request timeout in seconds (default: 30).
        /// </summary>
        public int TimeoutSeconds { get; set; } = 30;

        /// <summary>
        /// Duration to cache user context in minutes (default: 5).
        /// Set to 0 to disable caching and always refresh.
        /// </summary>
        public int ContextCacheDurationMinutes { get; set; } = 5;
    }
}
