/*
 * An assembly-level attribute that carries one name/value string pair; AllowMultiple lets an
 * assembly declare several, each with its own name.
 */
using System;

namespace GarmeVik.Attributes
{
    [AttributeUsage(AttributeTargets.Assembly, AllowMultiple = true)]
    public class CustomAssemblyAttribute : Attribute
    {
        public string Name { get; }
        public string Value { get; }

        public CustomAssemblyAttribute(string name, string value)
        {
            Name = name;
            Value = value;
        }
    }
}
