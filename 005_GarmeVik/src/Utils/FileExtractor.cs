using GarmeVik.Models;
using System;
using System.Diagnostics;
using System.IO;
using System.Threading;
using System.Threading.Tasks;
using System.Text.RegularExpressions;

namespace GarmeVik.Utils;

public static class FileExtractor
{
    public static async Task ExtractFileAsync(string sourceFile, string destinationPath, bool overwrite = false, bool clean = false, CancellationToken cancellationToken = default, IProgress<ExtractionProgress>? progress = null)
    {
        if (!Directory.Exists(destinationPath))
            Directory.CreateDirectory(destinationPath);
        else if (Directory.Exists(destinationPath) & clean)
        {
            Directory.Delete(destinationPath, true);
            Directory.CreateDirectory(destinationPath);
        }

        using var proc = new Process();

        // WaitForExitAsync below ends the wait with OperationCanceledException; the callback only
        // stops 7-Zip, and throws nothing into CancellationTokenSource.Cancel().
        using var registration = cancellationToken.Register(() =>
        {
            try
            {
                if (!proc.HasExited) proc.Kill();
            }
            catch (InvalidOperationException)
            {
                // Not started yet, or already gone.
            }
        });

        proc.StartInfo.FileName = Path.Combine(Path.GetTempPath(), @"7za.exe");
        proc.StartInfo.Arguments =
            $"x{(overwrite ? " -aoa" : " -aos")} -bsp1 -o\"{destinationPath}\" \"{sourceFile}\"";
        proc.StartInfo.UseShellExecute = false;
        proc.StartInfo.CreateNoWindow = true;
        proc.StartInfo.RedirectStandardOutput = true;
        proc.EnableRaisingEvents = true;

        proc.OutputDataReceived += (_, args) =>
        {
            // Parse output from 7zip.
            // This is not the best method of doing this, but there is no better means.
            if (progress != null && !string.IsNullOrEmpty(args.Data) &&
                Regex.IsMatch(args.Data, @"(\s*)([0-9]{1,3}%)(\s[0-9]*)(\s-\s)*(.*)"))
            {
                var match = Regex.Match(args.Data, @"(\s*)([0-9]{1,3}%)(\s[0-9]*)(\s-\s)*(.*)");
                if (int.TryParse(match.Groups[2].Value.TrimEnd('%'), out var percent))
                    progress.Report(new ExtractionProgress(percent, match.Groups[5].Value));
            }
        };

        proc.Start();
        proc.BeginOutputReadLine();
        await proc.WaitForExitAsync(cancellationToken);
    }
}
