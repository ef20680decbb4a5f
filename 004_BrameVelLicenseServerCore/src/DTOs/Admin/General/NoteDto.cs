/*
 * A note linked to an entity through the EntityId and EntityType pair, with author id, email and
 * name; UserId and CreatedDate may be null.
 */
using System;
using System.Text.Json.Serialization;
using TypeGen.Core.TypeAnnotations;

namespace BrameVel.LicenseServer.Core.DTOs.Admin.General
{
	[ExportTsInterface(OutputDir = "../com.bramevel.licenseserver.client/src/gen/dtos/admin/general")]
	public class NoteDto
	{
		public Guid Id { get; set; }
		public DateTimeOffset? CreatedDate { get; set; }
		public Guid EntityId { get; set; }
		public string EntityType { get; set; }
		public Guid? UserId { get; set; }
		public string UserEmail { get; set; }
		public string UserName { get; set; }
		public string Content { get; set; }
	}
}
