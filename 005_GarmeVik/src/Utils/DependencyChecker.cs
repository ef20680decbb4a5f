using Microsoft.Win32;
using Elnono.UpdateUtils;
using GarmeVik.BaseClasses;
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Text.Json;
using System.Threading.Tasks;

namespace GarmeVik.Utils;

public class DependencyChecker : Loggable
{
    public static DependencyChecker Instance { get; } = new DependencyChecker();

    private const int DOT_NET_4_6_2_VERSION = 394802;

    public async ValueTask<bool> CheckDependencies()
    {
        await ClearOldFiles();

        var ok = await Check7z();
        ok = await CheckDotNetFramework();
        if (ok)
            ok = await CheckWebview2();

        return ok;
    }

    /// <summary>
    /// Clears files and folders left in the temp folder by earlier runs of the installer
    /// </summary>
    /// <returns></returns>
    private Task ClearOldFiles()
    {
        var temp = Path.GetTempPath();
        var filesToDelete = new[]
        {
            "7za.exe",
            "7za.dll",
            "7zxa.dll",
            "NDP462-KB3151800-x86-x64-AllOS-ENU",
            "ElnonoExes.7z",
            "MicrosoftEdgeWebview2Setup.exe",
            "ElnonoData.7z",
            "ElnonoHelp.7z",
            "ElnonoSystem.7z",
            "ElnonoUtilities.7z"
        };

        var foldersToDelete = new[] { "ElnonoExes" };

        foreach (var file in filesToDelete)
        {
            var path = Path.Combine(temp, file);
            if (File.Exists(path))
                try
                {
                    File.Delete(path);
                }
                catch (Exception ex)
                {
                    Logger.Error(ex, $"Failed to delete temp file: {path}");
                }
        }

        foreach (var folder in foldersToDelete)
        {
            var path = Path.Combine(temp, folder);
            if (Directory.Exists(path))
                try
                {
                    Directory.Delete(path, true);
                }
                catch (Exception ex)
                {
                    Logger.Error(ex, $"Failed to delete temp directory: {path}");
                }
        }

        return Task.CompletedTask;
    }

    private async ValueTask<bool> Check7z()
    {
        var tempPath = Path.GetTempPath();
        var path = Path.Combine(tempPath, "7za.exe");
        if (File.Exists(path)) return true;

        await ResourceManager.ExtractResourceToFileAsync("7za.exe", null, true);
        await ResourceManager.ExtractResourceToFileAsync("7za.dll", null, true);
        await ResourceManager.ExtractResourceToFileAsync("7zxa.dll", null, true);

        return true;
    }

    /// <summary>
    /// Checks dependency on the machine for .Net Framework 4.6.2
    /// </summary>
    /// <returns></returns>
    private async ValueTask<bool> CheckDotNetFramework()
    {
        return await LogFunctionAsync(async () =>
        {
            var regObj = Registry.LocalMachine
                .OpenSubKey(@"SOFTWARE\Microsoft\NET Framework Setup\NDP\v4\Full")?
                .GetValue("Release");

            var hasDotNet462 = regObj is int rel && rel >= DOT_NET_4_6_2_VERSION;

            if (!hasDotNet462) hasDotNet462 = await InstallDotNetFramework();

            return hasDotNet462;
        });
    }

    public bool IsDotNet8DesktopInstalled()
    {
        var keysToCheck = new[]
        {
            @"SOFTWARE\dotnet\Setup\InstalledVersions\x64\sharedfx\Microsoft.WindowsDesktop.App",
            @"SOFTWARE\dotnet\Setup\InstalledVersions\x86\sharedfx\Microsoft.WindowsDesktop.App",
            @"SOFTWARE\WOW6432Node\dotnet\Setup\InstalledVersions\x64\sharedfx\Microsoft.WindowsDesktop.App"
        };

        foreach (var keyPath in keysToCheck)
            using (var key = Registry.LocalMachine.OpenSubKey(keyPath))
            {
                if (key == null) continue;

                var versions = key.GetValueNames();
                if (versions.Any(v => v.StartsWith("8.0")))
                    return true;
            }

        return false;
    }

    private async ValueTask<bool> InstallDotNetFramework()
    {
        return await LogFunctionAsync(async () =>
        {
            string exe;
            if (ResourceManager.ResourceExists("NDP462-KB3151800-x86-x64-AllOS-ENU.exe"))
                exe = ResourceManager.ExtractResourceToFile("NDP462-KB3151800-x86-x64-AllOS-ENU.exe");
            else
                await using (var utils = new WebUtils())
                {
                    var progress = new Progress<EnhancedDownloadProgress>();
                    exe = await utils.DownloadFileAsync(
                              @"https://downloads.vendor.example/storage/updates/NDP462-KB3151800-x86-x64-AllOS-ENU.exe",
                              progress) ??
                          string.Empty;
                }

            if (string.IsNullOrWhiteSpace(exe)) throw new Exception("Could not find .NET 4.6.2 dependency to install");

            var proc = Process.Start(new ProcessStartInfo(exe)
            {
                UseShellExecute = true,
                Arguments = "/passive /norestart",
                Verb = "runas"
            });

            if (proc == null) return false;

            await proc.WaitForExitAsync();

            return proc.ExitCode == 0;
        });
    }

    /// <summary>
    /// Checks the machine for the correct webview2 version
    /// </summary>
    /// <returns></returns>
    private async ValueTask<bool> CheckWebview2()
    {
        return await LogFunctionAsync(async () =>
        {
            string wv2 = null;
            try
            {
                wv2 = Microsoft.Web.WebView2.Core.CoreWebView2Environment.GetAvailableBrowserVersionString();
            }
            catch
            {
                // ignored
            }

            var hasWebview2 = !string.IsNullOrWhiteSpace(wv2);

            if (!hasWebview2) hasWebview2 = await InstallWebView2();

            return hasWebview2;
        });
    }

    private async ValueTask<bool> InstallWebView2()
    {
        return await LogFunctionAsync(async () =>
        {
            string exe;
            if (ResourceManager.ResourceExists("MicrosoftEdgeWebview2Setup.exe"))
                exe = ResourceManager.ExtractResourceToFile("MicrosoftEdgeWebview2Setup.exe");
            else
                await using (var utils = new WebUtils())
                {
                    var progress = new Progress<EnhancedDownloadProgress>();
                    exe = await utils.DownloadFileAsync(
                              @"https://downloads.vendor.example/storage/updates/MicrosoftEdgeWebview2Setup.exe",
                              progress) ??
                          string.Empty;
                }

            if (string.IsNullOrWhiteSpace(exe)) throw new Exception("Could not find Webview2 dependency to install");

            var proc = Process.Start(new ProcessStartInfo(exe)
            {
                UseShellExecute = true,
                Arguments = "/silent /install",
                Verb = "runas"
            });

            if (proc == null) return false;

            await proc.WaitForExitAsync();

            return proc.ExitCode == 0;
        });
    }

    /// <summary>
    /// Checks that the machine has an internet connection
    /// </summary>
    /// <returns></returns>
    public async Task<bool> CheckIfOnline(string? saveVersionPath = null)
    {
        return await LogFunctionAsync(async () =>
            {
                await using (var utils = new WebUtils())
                {
                    var version = await utils.GetServerVersion();
                    var online = !string.IsNullOrWhiteSpace(version);

                    return online;
                }
            }
        );
    }

    public bool CheckForUpdatedInstaller()
    {
        string versionString = Assembly.GetExecutingAssembly().GetName().Version.ToString();
        Logger.Info("Executing Version: " + versionString);
        Logger.Info("Server Version: " + InstallParameters.Instance.AvailableInstallerVersion);
        return versionString != InstallParameters.Instance.AvailableInstallerVersion;
    }
}
