/*
 * Holds user and address details taken from an external identity source, plus extra key/value
 * information that may hold several values per key.
 */
using System.Collections.Generic;
using System.Linq;
using System.Text.Json;

namespace BrameVel.LicenseServer.Core.DTOs.General;

public class ExternalUserInfoDto
{
    public string FirstName { get; set; }
    public string LastName  { get; set; }
    public string FullName  { get; set; }
    public string Email     { get; set; }

    public bool IsAdmin { get; set; }

    public bool IsTrusted { get; set; }
    
    public bool IsDeleted { get; set; }
    public bool IsDisabled { get; set; }
    public string UserName { get; set; }
    public string ExternalId { get; set; }
    public string ExternalAccountId { get; set; }
    public string ExternalUserAccountId { get; set; }
    public ExternalUserAddressInfoDto AddressInfo { get; set; }
    /// <summary>
    /// Starts as an empty lookup built from an empty list, so indexing any key yields an empty
    /// sequence instead of failing on null.
    /// </summary>
    public ILookup<string, object> ExtraInformation { get; set; } = new List<KeyValuePair<string, object>>().ToLookup(s => s.Key, s => s.Value);
}

public class ExternalUserAddressInfoDto
{
    public string CountryCode { get; set; }
    public string State { get; set; }
    public string StateCode { get; set; }
    public string PostalCode { get; set; }
    public string Line1 { get; set; }
    public string Line2 { get; set; }
}
