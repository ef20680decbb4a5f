using System.Reflection;

namespace GarmeVik.Attributes
{
    public class CustomAssemblyAttributes
    {
        public static readonly IReadOnlyDictionary<string, string> Attributes = Assembly.GetEntryAssembly()
                                                                                        .GetCustomAttributes<CustomAssemblyAttribute>()
                                                                                        .ToDictionary(s => s.Name, s => s.Value);

        public static T Bind<T>() where T : new()
        {
            var output = new T();

            var properties = typeof(T).GetProperties();
            PropertyInfo? unused = null;

            var unusedDict = new Dictionary<string, string>();

            foreach (var kvp in Attributes)
            {
                var property = properties.FirstOrDefault(s => s.Name == kvp.Key);
                if (property == null)
                {
                    unusedDict.Add(kvp.Key, kvp.Value);
                    continue;
                }

                if (property.PropertyType == typeof(string))
                {
                    property.SetValue(output, kvp.Value);
                }
                else if (property.PropertyType == typeof(int) && int.TryParse(kvp.Value, out var intVal))
                {
                    property.SetValue(output, intVal);
                }
                else if (property.PropertyType == typeof(bool) && bool.TryParse(kvp.Value, out var boolVal))
                {
                    property.SetValue(output, boolVal);
                }
                else
                {
                    property.SetValue(output, kvp.Value);
                }
            }

            foreach (var property in properties)
            {
                if (property.GetCustomAttribute<UnusedAssemblyAttribute>() is not null)
                {
                    unused = property;
                    break;
                }
            }

            if (unused is not null)
            {
                unused.SetValue(output, unusedDict);
            }

            return output;
        }
    }
}
