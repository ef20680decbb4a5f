/*
 * Wraps the offered add-ons; the array has no initializer and can be null.
 */
namespace BrameVel.LicenseServer.Core.REST;

public class AvailableAddOnsResponse
{
    public AvailableAddOn[] AddOns { get; set; }
}
