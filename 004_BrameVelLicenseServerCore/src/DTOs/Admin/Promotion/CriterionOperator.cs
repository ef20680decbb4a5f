/*
 * Comparison operators for criteria. The values are implicit, running from 0 for Equal to 7 for
 * GreaterThanOrEqual, so reordering renumbers them.
 */
using TypeGen.Core.TypeAnnotations;

namespace BrameVel.LicenseServer.Core.DTOs.Admin.Promotion
{
	[ExportTsEnum(OutputDir = "../com.bramevel.licenseserver.client/src/gen/models")]
	public enum CriterionOperator
	{
		Equal,
		NotEqual,
		In,
		NotIn,
		LessThan,
		LessThanOrEqual,
		GreaterThan,
		GreaterThanOrEqual
	}
}
