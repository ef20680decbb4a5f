/*
 * One add-on that can be offered, as an id and name.
 */
namespace BrameVel.LicenseServer.Core.REST;

public class AvailableAddOn
{
    public Guid Id { get; set; }
    public string Name { get; set; }
}
