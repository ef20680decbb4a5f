/*
 * Holds build metadata strings and a dictionary of other attributes; the static constructor fills
 * the single shared Current instance through CustomAssemblyAttributes.Bind before the type is
 * first used.
 */
namespace GarmeVik.Attributes
{
    public class BuildAttributes
    {
        public static readonly BuildAttributes Current;
        static BuildAttributes()
        {
            Current = CustomAssemblyAttributes.Bind<BuildAttributes>();
        }

        public string ElnonoAssemblyVersion { get; set; }
        public string ProductVersion { get; set; }
        public string Branch { get; set;}

        [UnusedAssembly]
        public Dictionary<string, string> OtherAttributes { get; set; } = new();
    }
}
