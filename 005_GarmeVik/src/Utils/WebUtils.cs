using System.Diagnostics;
using System.IO;
using System.Net.Http;
using GarmeVik.Attributes;
using GarmeVik.Models;
using Elnono.UpdateUtils;

namespace GarmeVik.Utils;

/// <summary>
/// The installer's calls to the update server (<see cref="UpdateUtils.UpdateServer"/>): the
/// installer version it offers, the packages' sizes and downloads, the country data and the
/// slideshow images. Relative URLs are on that server.
/// </summary>
public class WebUtils : IAsyncDisposable
{
    /// <summary>The packages every install downloads, beside the country's data.</summary>
    private static readonly string[] Packages = ["ElnonoFolderItems", "ElnonoExes", "ElnonoSystem", "ElnonoUtilities", "ElnonoHelp"];

    private readonly HttpClient _client = new() { BaseAddress = UpdateUtils.UpdateServer };

    private static string BranchFolder => $"/storage/updates/{BuildAttributes.Current.Branch.Replace("refs/heads/", "").Trim('/')}";

    /// <summary>
    /// The installer version the update server offers, which it also keeps as
    /// <see cref="InstallParameters.AvailableInstallerVersion"/>; null when the server can't be reached.
    /// </summary>
    public async Task<string?> GetServerVersion()
    {
        try
        {
            using var cancel = new CancellationTokenSource(TimeSpan.FromSeconds(15));
            string version = (await _client.GetStringAsync($"{BranchFolder}/InstallerVersion.txt", cancel.Token)).Trim();
            if (!string.IsNullOrWhiteSpace(version))
                InstallParameters.Instance.AvailableInstallerVersion = version;
            return version;
        }
        catch (Exception e) when (e is HttpRequestException or TaskCanceledException)
        {
            return null;
        }
    }

    /// <summary>The size of what the install downloads, with the data at dataUrl when one is given, as text.</summary>
    public async Task<string> GetDownloadSize(string? dataUrl)
    {
        long total = 0;
        foreach (string url in Packages.Select(p => $"{BranchFolder}/{p}.7z").Append(dataUrl).OfType<string>())
        {
            using var response = await _client.SendAsync(new HttpRequestMessage(HttpMethod.Head, url));
            response.EnsureSuccessStatusCode();
            total += response.Content.Headers.ContentLength ?? 0;
        }
        return UpdateUtils.FormatBytes(total);
    }

    /// <summary>The URL of the country's data (two-letter region code); the US data where the country has none.</summary>
    public async Task<string> GetDataUrl(string country)
    {
        string url = new Uri(UpdateUtils.UpdateServer, $"/storage/data/{country.ToUpperInvariant()}/ElnonoData.7z").ToString();
        return country.Equals("US", StringComparison.OrdinalIgnoreCase) || await UpdateUtils.CheckExistsAsync(url)
            ? url
            : await GetDataUrl("US");
    }

    /// <summary>
    /// Downloads the file to destination (by default the temp folder under the file's own name),
    /// reporting progress, and returns its path.
    /// </summary>
    public async Task<string> DownloadFileAsync(string url, IProgress<EnhancedDownloadProgress> progress, string? destination = null, CancellationToken token = default)
    {
        using var response = await _client.GetAsync(url, HttpCompletionOption.ResponseHeadersRead, token);
        response.EnsureSuccessStatusCode();
        destination ??= Path.Combine(Path.GetTempPath(), Path.GetFileName(new Uri(_client.BaseAddress!, url).LocalPath));
        long total = response.Content.Headers.ContentLength ?? -1;

        await using (Stream source = await response.Content.ReadAsStreamAsync(token))
        await using (var target = new FileStream(destination, FileMode.Create, FileAccess.Write, FileShare.None, 81920, true))
        {
            var buffer = new byte[81920];
            var clock = Stopwatch.StartNew();
            long received = 0;
            TimeSpan lastReport = TimeSpan.Zero;
            int read;
            while ((read = await source.ReadAsync(buffer, token)) > 0)
            {
                await target.WriteAsync(buffer.AsMemory(0, read), token);
                received += read;
                if (clock.Elapsed - lastReport >= TimeSpan.FromMilliseconds(250) || received == total)
                {
                    lastReport = clock.Elapsed;
                    progress.Report(new EnhancedDownloadProgress
                    {
                        Url = url,
                        BytesReceived = received,
                        TotalBytes = total,
                        BytesPerSecond = received / Math.Max(clock.Elapsed.TotalSeconds, 0.001),
                    });
                }
            }
        }
        return destination;
    }

    /// <summary>
    /// The slideshow images the server offers for installs or for updates: the files its
    /// /storage/slideshow/{mode}/index.txt lists, one a line. None when it offers none.
    /// </summary>
    public async Task<Stream[]> GetSlideshowImages(InstallMode mode)
    {
        string folder = $"/storage/slideshow/{mode.ToString().ToLowerInvariant()}";
        try
        {
            string index = await _client.GetStringAsync($"{folder}/index.txt");
            var images = new List<Stream>();
            foreach (string name in index.Split('\n', StringSplitOptions.RemoveEmptyEntries | StringSplitOptions.TrimEntries))
                images.Add(new MemoryStream(await _client.GetByteArrayAsync($"{folder}/{name}")));
            return images.ToArray();
        }
        catch (HttpRequestException)
        {
            return [];
        }
    }

    /// <summary>Opens the URL in the user's browser.</summary>
    public static void OpenUrl(string url) => Process.Start(new ProcessStartInfo(url) { UseShellExecute = true });

    public ValueTask DisposeAsync()
    {
        _client.Dispose();
        return ValueTask.CompletedTask;
    }
}
