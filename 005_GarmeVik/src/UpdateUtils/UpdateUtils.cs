using System.Net.Http;

namespace Elnono.UpdateUtils;

/// <summary>Progress of one download.</summary>
public class EnhancedDownloadProgress
{
    public string Url { get; init; } = string.Empty;
    public long BytesReceived { get; init; }
    /// <summary>The file's size, or -1 while the server has not told it.</summary>
    public long TotalBytes { get; init; }
    public double BytesPerSecond { get; init; }
}

public static class UpdateUtils
{
    /// <summary>The update server; relative URLs such as /storage/updates/... are on it.</summary>
    public static readonly Uri UpdateServer = new("https://downloads.vendor.example/");

    private static readonly string[] Units = ["B", "KB", "MB", "GB", "TB"];

    /// <summary>A download speed as text, e.g. "2.4 MB/s".</summary>
    public static string GetSpeed(double bytesPerSecond) => FormatBytes(bytesPerSecond) + "/s";

    /// <summary>A number of bytes as text in the largest unit that keeps it at 1 or more, e.g. "1.5 GB".</summary>
    public static string FormatBytes(double bytes)
    {
        int unit = 0;
        while (bytes >= 1024 && unit < Units.Length - 1)
        {
            bytes /= 1024;
            unit++;
        }
        return $"{bytes:0.#} {Units[unit]}";
    }

    /// <summary>Whether the file is on the server; a relative URL is on the update server.</summary>
    public static async Task<bool> CheckExistsAsync(string url, CancellationToken token = default)
    {
        try
        {
            using var client = new HttpClient { BaseAddress = UpdateServer, Timeout = TimeSpan.FromSeconds(15) };
            using var response = await client.SendAsync(new HttpRequestMessage(HttpMethod.Head, url), token);
            return response.IsSuccessStatusCode;
        }
        catch (HttpRequestException)
        {
            return false;
        }
        catch (TaskCanceledException) when (!token.IsCancellationRequested)
        {
            return false;
        }
    }
}
