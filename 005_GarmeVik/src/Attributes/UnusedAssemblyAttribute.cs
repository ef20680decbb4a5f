/*
 * A parameterless marker attribute for properties, allowed once per property and inherited by
 * overrides; it carries no data.
 */
using System;

namespace GarmeVik.Attributes
{
    [AttributeUsage(AttributeTargets.Property, AllowMultiple = false, Inherited = true)]
    public class UnusedAssemblyAttribute : Attribute
    {
        public UnusedAssemblyAttribute() 
        { 
        }
    }
}
