/*
 * Declares six attribute types that carry TypeScript export metadata as plain strings and flags;
 * they hold data only and contain no logic. The class, interface and enum markers carry an
 * OutputDir. The property-level attributes carry a default expression, a type override with an
 * import path, or a member name. Each allows only one use per target, and without an access
 * modifier all are internal to this assembly.
 */
using System;

#pragma warning disable IDE0130 // Namespace does not match folder structure
namespace TypeGen.Core.TypeAnnotations
#pragma warning restore IDE0130 // Namespace does not match folder structure
{

	[AttributeUsage(AttributeTargets.Class | AttributeTargets.Interface, AllowMultiple = false)]
	sealed class ExportTsClassAttribute : Attribute
	{
		public string OutputDir { get; set; }
	}

	[AttributeUsage(AttributeTargets.Class | AttributeTargets.Interface, AllowMultiple = false)]
	sealed class ExportTsInterfaceAttribute : Attribute
	{
		public string OutputDir { get; set; }
	}

	[AttributeUsage(AttributeTargets.Enum, AllowMultiple = false)]
	sealed class ExportTsEnumAttribute : Attribute
	{
		public string OutputDir { get; set; }
	}

	[AttributeUsage(AttributeTargets.Property | AttributeTargets.Field, AllowMultiple = false)]
	sealed class TsDefaultValueAttribute(string defaultValue) : Attribute
	{
		public string DefaultValue { get; } = defaultValue;
	}

	/// <summary>
	/// Optional parameters let callers pass only a type name, but the DTOs here pass all four
	/// values.
	/// </summary>
	[AttributeUsage(AttributeTargets.Property | AttributeTargets.Field, AllowMultiple = false)]
	sealed class TsTypeAttribute(string typeName, string? importPath = null, string? originalTypeName = null, bool isDefaultExport = false) : Attribute
	{
		public string TypeName { get; } = typeName;
		public string? ImportPath { get; } = importPath;
		public string? OriginalTypeName { get; } = originalTypeName;
		public bool IsDefaultExport { get; } = isDefaultExport;
	}

	[AttributeUsage(AttributeTargets.Property | AttributeTargets.Field, AllowMultiple = false)]
	sealed class TsMemberNameAttribute(string name) : Attribute
	{
		public string Name { get; } = name;
	}
}
