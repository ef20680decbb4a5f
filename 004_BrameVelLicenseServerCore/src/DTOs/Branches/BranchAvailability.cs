/*
 * Branch availability levels; unlike its sibling enums, this one carries no TypeScript export
 * attribute.
 */
namespace BrameVel.LicenseServer.Core.DTOs.Branches;

public enum BranchAvailability
{
	None = 0,
	Public = 1,
	Account = 2,
	Computer = 3,
}
