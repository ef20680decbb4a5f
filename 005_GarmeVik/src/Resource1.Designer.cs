//------------------------------------------------------------------------------
// Strongly typed access to Resource1.resx.
//------------------------------------------------------------------------------

namespace GarmeVik {
    using System.Globalization;
    using System.Resources;

    /// <summary>
    ///   The installer's embedded documents.
    /// </summary>
    public class Resource1 {

        private static ResourceManager? resourceMan;

        /// <summary>
        ///   The ResourceManager of "GarmeVik.Resource1".
        /// </summary>
        public static ResourceManager ResourceManager =>
            resourceMan ??= new ResourceManager("GarmeVik.Resource1", typeof(Resource1).Assembly);

        public static CultureInfo? Culture { get; set; }

        /// <summary>
        ///   The licence agreement (Resources/License.txt), as bytes of UTF-8 text.
        /// </summary>
        public static byte[] License => (byte[])ResourceManager.GetObject("License", Culture)!;
    }
}
