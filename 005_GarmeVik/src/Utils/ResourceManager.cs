/*
 * Finds embedded resources in the executing assembly by a file-like path and copies them to disk,
 * synchronously or asynchronously. Both extract methods map the path to a manifest resource name,
 * default the output to the temp folder under the path's file name, and return the path written.
 * When the resource is absent they throw FileNotFoundException before touching the output file.
 */
using System.IO;
using System.Reflection;
using System.Threading;
using System.Threading.Tasks;

namespace GarmeVik.Utils
{
    public class ResourceManager
    {
        /// <summary>
        /// Turns slashes into dots, trims leading dots and prefixes the root namespace:
        /// "/Tools/app.zip" becomes ".Tools.app.zip", then "Tools.app.zip", then
        /// "GarmeVik.Tools.app.zip". Manifest names are case-sensitive, so the path must match the
        /// embedded name's casing.
        /// </summary>
        private static string GetValidResourceName(string resourceName)
        {
            return $"GarmeVik.{resourceName.Replace("/", ".").Replace("\\", ".").TrimStart('.')}";
        }

        /// <summary>
        /// Opens the stream only to test that it exists, and disposes it at once.
        /// </summary>
        public static bool ResourceExists(string resourceName)
        {
            string validResourceName = GetValidResourceName(resourceName);

            using Stream? resourceStream = Assembly.GetExecutingAssembly().GetManifestResourceStream(validResourceName);
            return resourceStream != null;
        }

        public static string ExtractResourceToFile(string resourceName, string? outputPath = null, bool overwrite = false)
        {
            string validResourceName = GetValidResourceName(resourceName);

            // If no output path is specified, use the temp directory
            if (outputPath == null)
            {
                // Path.GetFileName keeps only the last segment, so "Tools/app.zip" is written to
                // the temp folder as app.zip.
                outputPath = Path.Combine(Path.GetTempPath(), Path.GetFileName(resourceName));
            }

            using Stream? resourceStream = Assembly.GetExecutingAssembly().GetManifestResourceStream(validResourceName);
            if (resourceStream == null)
            {
                // Thrown before any deletion, so an existing output file survives a missing
                // resource.
                throw new FileNotFoundException($"Embedded resource '{resourceName}' not found.");
            }

            // Delete existing file if overwrite is true and file exists
            if (overwrite && File.Exists(outputPath))
            {
                File.Delete(outputPath);
            }

            using var fileStream = new FileStream(outputPath, FileMode.Create, FileAccess.Write);
            resourceStream.CopyTo(fileStream);

            return outputPath;
        }


        public static async Task<string> ExtractResourceToFileAsync(string resourceName, string? outputPath = null, bool overwrite = false, CancellationToken token = default)
        {
            string validResourceName = GetValidResourceName(resourceName);

            // If no output path is specified, use the temp directory
            if (outputPath == null)
            {
                outputPath = Path.Combine(Path.GetTempPath(), Path.GetFileName(resourceName));
            }

            await using Stream? resourceStream = Assembly.GetExecutingAssembly().GetManifestResourceStream(validResourceName);
            if (resourceStream == null)
            {
                throw new FileNotFoundException($"Embedded resource '{resourceName}' not found.");
            }

            // Delete existing file if overwrite is true and file exists
            if (overwrite && File.Exists(outputPath))
            {
                File.Delete(outputPath);
            }

            await using var fileStream = new FileStream(outputPath, FileMode.Create, FileAccess.Write);
            // The token cancels only the copy; the output file has already been created by then.
            await resourceStream.CopyToAsync(fileStream, token);

            return outputPath;
        }
    }
}
