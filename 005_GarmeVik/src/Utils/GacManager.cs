using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Security.Principal;
using System.Threading.Tasks;

namespace GarmeVik.Utils
{
    public class GacManager
    {
        public static async Task<bool> InstallToGacAsync(string dllPath)
        {
            if (!File.Exists(dllPath))
            {
                Console.WriteLine($"DLL not found: {dllPath}");
                return false;
            }

            // Properly escape the path for PowerShell
            var escapedPath = dllPath.Replace("'", "''");

            var psScript = $@"
                try {{
                    [System.Reflection.Assembly]::Load('System.EnterpriseServices, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a') | Out-Null
                    $publish = New-Object System.EnterpriseServices.Internal.Publish
                    
                    # Remove old version
                    try {{ 
                        $publish.GacRemove('{escapedPath}')
                        Write-Host 'Removed old version from GAC'
                    }} catch {{ 
                        Write-Host 'No old version in GAC'
                    }}
                    
                    # Install new version
                    $publish.GacInstall('{escapedPath}')
                    Write-Host 'Successfully installed to GAC'
                    exit 0
                }} catch {{
                    Write-Error $_.Exception.Message
                    exit 1
                }}
            ";

            var startInfo = new ProcessStartInfo
            {
                FileName = "powershell.exe",
                Arguments = $"-ExecutionPolicy Bypass -NoProfile -Command \"{psScript}\"",
                RedirectStandardOutput = true,
                RedirectStandardError = true,
                UseShellExecute = false,
                CreateNoWindow = true
            };

            try
            {
                using var process = new Process { StartInfo = startInfo };
                process.Start();

                var outputTask = process.StandardOutput.ReadToEndAsync();
                var errorTask = process.StandardError.ReadToEndAsync();

                await process.WaitForExitAsync();

                var output = await outputTask;
                var error = await errorTask;

                if (!string.IsNullOrWhiteSpace(output))
                {
                    Console.WriteLine(output);
                }
                if (!string.IsNullOrWhiteSpace(error))
                {
                    Console.WriteLine($"Errors: {error}");
                }

                return process.ExitCode == 0;
            }
            catch (Exception ex)
            {
                Console.WriteLine($"Error installing to GAC: {ex.Message}");
                return false;
            }
        }

        /// <summary>
        /// Alternative method with elevation prompt
        /// </summary>
        public static async Task<bool> InstallToGacWithElevationAsync(string dllPath)
        {
            if (!File.Exists(dllPath))
            {
                Console.WriteLine($"DLL not found: {dllPath}");
                return false;
            }

            var escapedPath = dllPath.Replace("'", "''");

            var psScript = $@"
                try {{
                    [System.Reflection.Assembly]::Load('System.EnterpriseServices, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a') | Out-Null
                    $publish = New-Object System.EnterpriseServices.Internal.Publish
                    
                    try {{ $publish.GacRemove('{escapedPath}') }} catch {{}}
                    $publish.GacInstall('{escapedPath}')
                    
                    exit 0
                }} catch {{
                    exit 1
                }}
            ";

            var startInfo = new ProcessStartInfo
            {
                FileName = "powershell.exe",
                Arguments = $"-ExecutionPolicy Bypass -NoProfile -Command \"{psScript}\"",
                UseShellExecute = true,
                CreateNoWindow = false,
                Verb = "runas"
            };

            try
            {
                using var process = Process.Start(startInfo);
                if (process == null)
                {
                    Console.WriteLine("Failed to start PowerShell process");
                    return false;
                }

                await process.WaitForExitAsync();
                return process.ExitCode == 0;
            }
            catch (Exception ex)
            {
                Console.WriteLine($"Error installing to GAC: {ex.Message}");
                return false;
            }
        }

        public static async Task<bool> InstallMultipleToGacAsync(params string[] dllPaths)
        {
            var tasks = dllPaths.Select(path => InstallToGacAsync(path));
            var results = await Task.WhenAll(tasks);
            return results.All(r => r);
        }

        public static bool IsRunningAsAdmin()
        {
            var identity = WindowsIdentity.GetCurrent();
            var principal = new WindowsPrincipal(identity);
            return principal.IsInRole(WindowsBuiltInRole.Administrator);
        }
    }
}
