using BrameVel.LicenseServer.Core.REST;

namespace BrameVel.LicenseServer.Client.User.Context
{
    /// <summary>
    /// Represents user and account context for the authenticated user.
    /// </summary>
    public class UserContext
    {
        /// <summary>
        /// User's unique identifier.
        /// Extracted from claims: int_account_user_id.
        /// </summary>
        public Guid UserId { get; set; }

        /// <summary>
        /// Account's unique identifier.
        /// Extracted from claims: int_account_id.
        /// </summary>
        public Guid AccountId { get; set; }

        /// <summary>
        /// Account name (optional).
        /// Extracted from claims: int_account_name.
        /// </summary>
        public string? AccountName { get; set; }

        /// <summary>
        /// User's email address (optional).
        /// Extracted from claims: email.
        /// </summary>
        public string? Email { get; set; }

        /// <summary>
        /// User's display name (optional).
        /// Extracted from claims: name.
        /// </summary>
        public string? Name { get; set; }

        /// <summary>
        /// All claims returned for the token, keyed by claim type.
        /// </summary>
        public Dictionary<string, string> Claims { get; set; } = new();
        
        /// <summary>
        /// When this context was loaded.
        /// </summary>
        public DateTimeOffset LoadedAt { get; set; }
    }
}
