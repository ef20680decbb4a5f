/*
 * Runs a desktop installation from start to finish and reports its progress to a WPF dispatcher.
 * It first waits until no product executable is locked and installs the .NET 8 desktop runtime if
 * it is missing. It then places the .7z packages in the temp folder, either downloaded from the
 * update server or unpacked from embedded resources, and extracts binaries, data and help into
 * each product location before the state-file, leftover-file and firewall steps. Installed
 * binaries are MD5-checked against manifests shipped in the packages, and on online installs
 * damaged packages are re-downloaded for a bounded number of rounds. Each progress report goes
 * through five private helpers that raise public events on the dispatcher thread. Two further
 * entry points replace the installer itself with a newer build by relaunching it and exiting.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Security.AccessControl;
using System.Security.Cryptography;
using System.Security.Principal;
using System.Threading;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Threading;
using Microsoft.Win32;
using Elnono.Login;
using Elnono.Login.Utils;
using Elnono.UpdateUtils;
using GarmeVik.Attributes;
using GarmeVik.BaseClasses;
using GarmeVik.Models;
using GarmeVik.Resources;
using GarmeVik.Utils;
using BrameVel.LicenseServer.Client.User;
using NLog;
using Assembly = System.Reflection.Assembly;

namespace GarmeVik.Utils
{
    /// <summary>
    /// Keeps no install settings of its own: products, online mode, country, language and dark mode
    /// are all read from the InstallParameters.Instance singleton at the moment each step runs, and
    /// downloaded or unpacked packages are shared between steps only through fixed file names in
    /// the temp folder.
    /// </summary>
    public class InstallerUtil : Loggable
    {
        /// <summary>
        /// Fixed name of the hash manifest each package ships with; one "relative/path hash" line per installed file.
        /// </summary>
        private const string HashManifestFileName = "FileHashes.txt";

        /// <summary>
        /// How many times a damaged package will be re-downloaded before the installer gives up and reports a failure.
        /// </summary>
        private const int MaxRedownloadAttempts = 3;

        /// <summary>
        /// The UI dispatcher that every event is raised through; each helper near the end of the
        /// class queues its invocation on it at DataBind priority and waits for it to run.
        /// </summary>
        private readonly Dispatcher _dispatcher;

        /// <summary>
        /// Raised at the start of each stage. step and totalSteps count within that stage, not
        /// across the whole install, so the same run reports 0 of 5, later 1 of 3, and 0 of 0 for
        /// stages with no count.
        /// </summary>
        public delegate void InstallerStepDelegate(string stepName, int step, int totalSteps);

        /// <summary>
        /// Download progress taken from WebUtils: the file's URL, bytes received so far, total
        /// size, the raw speed in bytes per second, and the same speed formatted by
        /// UpdateUtils.GetSpeed.
        /// </summary>
        public delegate void OnlineDownloadDelegate(string file, long downloaded, long size, double speed,
            string speedText);

        /// <summary>
        /// Fine-grained progress inside the current stage, as a status text and a 0–100 percentage.
        /// </summary>
        public delegate void SubStepDelegate(string text, int percentDone);

        /// <summary>
        /// Per-file extraction progress; the copy loop in InstallBinariesAsync also uses it,
        /// reporting 0 before and 100 after each copied file.
        /// </summary>
        public delegate void ExtractionDelegate(string file, int percentDone);

        /// <summary>
        /// Carries the outcome of a run: success, and either a translated status text or the
        /// message of the exception that stopped the install.
        /// </summary>
        public delegate void InstallationCompleteDelegate(bool success, string message);

        /// <summary>
        /// The dispatcher passed here must belong to the UI thread, because all five events and the
        /// open-files message box are run on it.
        /// </summary>
        public InstallerUtil(Dispatcher dispatcher)
        {
            _dispatcher = dispatcher;
        }

        /// <summary>
        /// Set when a cancellation has been reported, either by the token callback in Install or by
        /// its OperationCanceledException handler. NeedCancel checks it between steps, so work also
        /// stops at the next checkpoint when a callee does not watch the token.
        /// </summary>
        public bool IsCancelled { get; private set; }

        /// <summary>
        /// A single file whose hash did not match the one recorded at build time.
        /// </summary>
        private sealed record HashMismatch(
            string Package,
            string RelativePath,
            string InstalledPath,
            string ExpectedHash,
            string? ActualHash)
        {
            /// <summary>
            /// A null ActualHash means the installed file was not found at all, as opposed to being
            /// found and hashing to a different value.
            /// </summary>
            public bool IsMissing => ActualHash == null;

            /// <summary>
            /// Builds the log line for one bad file: package and relative path, followed either by
            /// the folder the file was missing from or by the expected and found hashes.
            /// </summary>
            public override string ToString()
            {
                return IsMissing
                    ? $"{Package}\\{RelativePath}: missing from {InstalledPath}"
                    : $"{Package}\\{RelativePath}: expected {ExpectedHash}, found {ActualHash}";
            }
        }

        /// <summary>
        /// Orders the stages so each one finds its inputs: the runtime first, the packages in the
        /// temp folder before any extraction, folders created before files are copied in, and
        /// binaries validated before data, help and post-install work. Any exception other than
        /// cancellation is logged, the temp packages are deleted and OnInstallationComplete is
        /// raised with false and the exception message; nothing is rethrown to the caller.
        /// </summary>
        public async Task Install(CancellationToken token = default)
        {
            // If the token fires mid-install, this callback runs on the cancelling thread: it
            // deletes the temp packages, sets IsCancelled so the next NeedCancel throws, and
            // reports the cancellation. Disposing the registration, explicitly below or at the end
            // of the using scope, keeps it from running later.
            using var registration = token.Register(async () =>
            {
                try
                {
                    await Cleanup();
                }
                catch
                {
                    // ignored
                }
                finally
                {
                    // Kept in finally so the flag is raised and the cancellation reported even
                    // when Cleanup throws.
                    IsCancelled = true;
                    await InstallationComplete(false, Translations.InstallationCancelledByUser);
                }
            });
            try
            {
                // Polls once a second until no target executable is locked; choosing Cancel in its
                // dialog throws OperationCanceledException, which the second catch below reports.
                await CheckFilesOpen(token);
                NeedCancel();
                #region Check if we need to install .Net 8 Runtime
                // Runs only when the .NET 8 desktop runtime is absent; a failed launch or a
                // nonzero exit of the runtime installer makes InstallNet8Async return false, and
                // the exception thrown here ends the install through the general handler.
                if (!DependencyChecker.Instance.IsDotNet8DesktopInstalled())
                {
                    await InstallerStep(Translations.InstallingNET8DesktopRuntime, 0, 2);
                    if (!await InstallNet8Async(token))
                    {
                        throw new Exception("Could not install .NET 8");
                    }
                }
                #endregion

                #region Download our installer parts
                // Both branches leave the packages in the temp folder under the same file names,
                // which every later extraction and validation step reads.
                if (InstallParameters.Instance.IsOnline)
                {
                    await InstallerStep(Translations.DownloadingOnlineFiles, 0, 5);
                    await DownloadAsync(token);
                }
                else
                {
                    await InstallerStep(Translations.PreparingFiles, 0, 5);
                    await LoadFilesToTemp(token);
                }

                NeedCancel();
                #endregion
                // ToList runs CreateDirectories' lazy iterator once, here, so every folder exists
                // before extraction starts and all later stages share one list instead of
                // enumerating the sequence again.
                var productLocations = CreateDirectories().ToList();
                #region Install binaries from our installer parts

                await InstallerStep(Translations.InstallingFiles, 0, 3);
                // Extracts and copies the binaries, then hash-checks them; a mismatch that
                // survives the re-download rounds throws and lands in the general handler below.
                await InstallAndValidateBinariesAsync(productLocations, token);

                NeedCancel();

                #endregion

                #region Install data from our installer parts

                await InstallData(productLocations, token);

                #endregion

                #region Install Help from our installer parts

                NeedCancel();
                await InstallHelp(productLocations, token);

                #endregion

                #region Do post installation steps

                NeedCancel();
                // Runs the state-file, leftover-file and firewall tasks for each location in turn.
                await PostInstall(productLocations, token);

                #endregion

                // Access is widened only after every file is in place, so it also covers what
                // extraction created; failures here are logged and do not stop the install.
                foreach (var location in productLocations)
                {
                    GrantFullControl(location.Location);
                }

                // Past this point a cancel no longer reports; one that came before has reported already
                registration.Dispose();
                // A cancel that arrived before the registration was disposed has already been
                // reported by the callback; throwing here routes it to the silent first catch, so
                // success is not reported on top of it.
                token.ThrowIfCancellationRequested();
                await InstallationComplete(true, Translations.InstallationComplete);
                // The temp packages are removed only after the success event has been raised.
                await Cleanup();
            }
            catch (OperationCanceledException) when (token.IsCancellationRequested)
            {
                // The token's registration cleans up and reports the cancellation
            }
            catch (OperationCanceledException)
            {
                // An OperationCanceledException while the token is not cancelled comes from the
                // Cancel button of the open-files dialog or from NeedCancel; nothing else reports
                // it, so this handler sets the flag and reports it.
                await Cleanup();
                IsCancelled = true;
                await InstallationComplete(false, Translations.InstallationCancelledByUser);
            }
            catch (Exception e)
            {
                // Covers failed downloads, a failed runtime install and failed hash validation;
                // the exception text becomes the message shown to subscribers.
                Logger.Error(e);
                await Cleanup();
                await InstallationComplete(false, e.Message);
            }
        }

        /// <summary>
        /// Clears the read-only bit on every file under the folder, subfolders included, so the
        /// extraction that follows at the call site can overwrite them; a folder that does not
        /// exist is a no-op.
        /// </summary>
        private void MarkDirectoryNotReadOnly(string directory)
        {
            if (!Directory.Exists(directory)) return;

            foreach (var file in Directory.GetFiles(directory, "*.*", SearchOption.AllDirectories))
            {
                MarkFileNotReadOnly(file);
            }
        }

        private void MarkFileNotReadOnly(string filename)
        {
            // Files that are already writable are left untouched; a failure to clear the bit is
            // logged and the walk continues, so one stubborn file does not stop the rest.
            if (!new FileInfo(filename).IsReadOnly) return;
            try
            {
                var att = File.GetAttributes(filename);
                // Removes only the ReadOnly flag and keeps the others, so Hidden plus ReadOnly
                // becomes Hidden.
                att &= ~FileAttributes.ReadOnly;
                File.SetAttributes(filename, att);
            }
            catch (Exception e)
            {
                Logger.Error(e);
            }
        }

        /// <summary>
        /// Grants a specified user or group full control over a folder.
        /// </summary>
        /// <param name="folderPath">Path to the folder.</param>
        private void GrantFullControl(string folderPath)
        {
            try
            {
                // Errors are logged rather than thrown, so a folder whose permissions cannot be
                // changed does not fail an install whose files are already in place.
                UserSessionHelper.EnsurePathAccess(folderPath);
            }
            catch (UnauthorizedAccessException ex)
            {
                Logger.Error(ex, "Unauthorized access: " + ex.Message);
                Logger.Error(ex, "Ensure the application has sufficient permissions to modify folder security.");
            }
            catch (Exception ex)
            {
                Logger.Error(ex, "An error occurred: " + ex.Message);
            }
        }

        /// <summary>
        /// First half of the self-update: downloads the latest installer for the build's branch,
        /// launches it with this process's arguments plus this executable's path appended last, and
        /// exits. FinishUpdateInstaller, running in the new copy, reads that last argument. Only
        /// failures are reported through OnInstallationComplete; on success the process ends before
        /// the method returns.
        /// </summary>
        public async Task StartUpdateInstaller(CancellationToken token = default)
        {
            try
            {
                Logger.Info("Downloading New Installer...");
                // A total of zero marks this as a stage without a step count.
                await InstallerStep(Translations.DownloadingNewInstaller, 0, 0);
                await using var utils = new WebUtils();
                var progress = new Progress<EnhancedDownloadProgress>(async e =>
                {
                    await OnlineDownload(e.Url,
                        e.BytesReceived,
                        e.TotalBytes,
                        e.BytesPerSecond, UpdateUtils.GetSpeed(e.BytesPerSecond));
                });
                var branch = BuildAttributes.Current.Branch;
                // Normalises the build's branch into a URL segment: "refs/heads/main/" loses its
                // prefix to become "main/", and the trailing slash is then trimmed to leave
                // "main".
                branch = branch.Replace("refs/heads/", "").TrimStart('/').TrimEnd('/');
                var path = await utils.DownloadFileAsync(
                    $"/storage/updates/{branch}/OnlineInstaller.exe",
                    progress, null, token);
                // The symbol file is optional: it is fetched only when the server reports that it
                // exists, and the result of that download is not checked.
                if (await UpdateUtils.CheckExistsAsync($"/storage/updates/{branch}/GarmeVik.pdb"))
                {
                    await utils.DownloadFileAsync(
                        $"/storage/updates/{branch}/GarmeVik.pdb",
                        progress, null, token);
                }

                // An empty path means the download produced no installer, so nothing is launched
                // and the translated error is reported.
                if (string.IsNullOrWhiteSpace(path))
                    throw new Exception(Translations.CouldNotDownloadNewInstallerPleaseTryAgainLater);
                var args = new ProcessStartInfo(path);
                // Copies the original arguments without the executable path at index 0, then
                // appends that path last; for example, old.exe run with --x launches the new
                // installer with --x old.exe.
                foreach (var arg in Environment.GetCommandLineArgs().Skip(1))
                {
                    args.ArgumentList.Add(arg);
                }

                args.ArgumentList.Add(Environment.GetCommandLineArgs().First());
                args.Verb = "runas";
                var proc = new Process() { StartInfo = args };
                proc.Start();
                // Exits straight after the launch so this executable can be released; the new copy
                // polls until that happens before deleting it.
                Environment.Exit(0);
            }
            catch (Exception e)
            {
                await InstallationComplete(false, e.Message);
            }
        }

        /// <summary>
        /// Second half of the self-update, running as the downloaded copy. It waits for the old
        /// installer, named by the last argument, to be released, deletes it, copies this
        /// executable to the old path, relaunches from there and exits. A missing, empty or
        /// undeletable old path throws, and the failure is reported through OnInstallationComplete.
        /// </summary>
        public async Task FinishUpdateInstaller(CancellationToken token = default)
        {
            try
            {
                Logger.Info("Finishing update installer...");
                await InstallerStep(Translations.FinishingUpdatingInstaller, 0, 0);
                var args = Environment.GetCommandLineArgs();
                // By the argument layout StartUpdateInstaller uses, the last argument is the path
                // of the installer being replaced.
                var oldPath = args.Last();
                if (!string.IsNullOrEmpty(oldPath) && File.Exists(oldPath))
                {
                    Logger.Trace("Removing the old installer");
                    var iter = 0;
                    // At most ten checks with a five-second wait after each busy one, about fifty
                    // seconds in all; the token can cut the wait short.
                    while (iter < 10)
                    {
                        Logger.Trace($"Checking if file is still in use. Iteration {++iter}");
                        if (await CheckFileOpen(oldPath))
                        {
                            Logger.Trace("File still in use. Waiting 5 seconds...");
                            await Task.Delay(5000, token);
                        }
                        else
                        {
                            Logger.Trace("File no longer in use, deleting...");
                            File.Delete(oldPath);
                            break;
                        }
                    }

                    // The file can still exist here only when all ten checks found it locked,
                    // because a failed File.Delete would have thrown.
                    if (File.Exists(oldPath))
                    {
                        Logger.Error($"Could not delete the old installer \"{oldPath}\"");
                        throw new Exception(Translations.CouldNotDeleteTheOldInstaller);
                    }
                }
                else
                {
                    // Tells a missing argument apart from a path that does not exist, so the
                    // message says which case occurred.
                    if (string.IsNullOrWhiteSpace(oldPath))
                    {
                        Logger.Error($"Cannot remove the old installer: No file in command line args.");
                        throw new Exception(Translations.NoInstallerProvided);
                    }

                    Logger.Error($"Cannot remove the old installer: Cannot find \"{oldPath}\"");
                    throw new Exception(string.Format(Translations.CouldNotFindTheOldInstaller, oldPath));
                }

                // args.First() is this process's own executable, so the new build is copied to
                // where the old one was started from; copying without overwrite succeeds because
                // the old file was just deleted.
                File.Copy(args.First(), oldPath);

                var startupInfo = new ProcessStartInfo(oldPath);
                // The old installer's path, last, is left out: the restarted installer is no longer the new one.
                foreach (var arg in args.Skip(1).SkipLast(1).Where(s => s != "--AcceptEula"))
                {
                    // Besides the trailing old path and the executable path, any --AcceptEula
                    // argument is also left out of what the relaunched copy receives.
                    startupInfo.ArgumentList.Add(arg);
                }

                var process = new Process();
                startupInfo.Verb = "runas";
                process.StartInfo = startupInfo;
                process.Start();
                Environment.Exit(0);
            }
            catch (Exception e)
            {
                Logger.Error(e, "Error finishing update installer");
                await InstallationComplete(false, e.Message);
            }
        }

        /// <summary>
        /// Repeats one-second rounds until no product executable is locked. Every tenth consecutive
        /// busy round shows a dialog on the UI thread: OK keeps polling and Cancel throws
        /// OperationCanceledException. A cancelled token stops the wait by throwing from
        /// Task.Delay.
        /// </summary>
        private async Task CheckFilesOpen(CancellationToken token)
        {
            var open = false;
            var attempt = 0;
            do
            {
                NeedCancel();
                // Reset at the start of each round, so a product closed since the previous pass no
                // longer counts as open.
                open = false;
                foreach (var location in InstallParameters.Instance.Products)
                {
                    var dir = location.Location;
                    // Each product kind checks its own executables; a product kind not matched by
                    // these branches never counts as open.
                    if (location.Product == Product.Elnono)
                    {
                        open |= await CheckElnonoOpen(dir);
                    }
                    else if (location.Product == Product.CNCOperator)
                    {
                        open |= await CheckCNCOperatorOpen(dir);
                    }
                    else if (location.Product == Product.PaperlessShop)
                    {
                        open |= await CheckPaperlessShopOpen(dir);
                    }
                }
                if (open)
                {
                    // attempt counts busy rounds only, so the dialog appears on busy rounds 10,
                    // 20, 30 and so on, roughly every ten seconds.
                    if (++attempt % 10 == 0)
                    {
                        // The placeholder is filled with an empty string, so only the surrounding
                        // translated text is shown.
                        await InstallerStep(string.Format(Translations.PleaseClose0BeforeProceeding, ""), 0, 1);
                        // MessageBox has to run on the UI thread; InvokeAsync runs it there, and
                        // awaiting it waits for the user's choice.
                        var box = await _dispatcher.InvokeAsync(() =>
                        {
                            return MessageBox.Show(
                                "Please close all instances of Elnono, Optimizer, CNC Operator, Paperless Shop, or Help Documentation. Once all are closed please click OK to try again.",
                                "Files Open", MessageBoxButton.OKCancel, MessageBoxImage.Warning);
                        });
                        if (box == MessageBoxResult.Cancel)
                        {
                            throw new OperationCanceledException();
                        }
                    }
                }

                // The delay observes the token, so a cancel during the wait throws at once instead
                // of starting another round.
                if (open)
                    await Task.Delay(1000, token);
            } while (open);
        }

        /// <summary>
        /// Counts the location as open when its main executable is locked.
        /// </summary>
        private async Task<bool> CheckPaperlessShopOpen(string location)
        {
            return await CheckFileOpen(Path.Combine(location, "ElnonoAssemblyCutlistApp.exe"));
        }

        /// <summary>
        /// Checks the main executable first and the second one only if the first was free; either
        /// being locked counts as open.
        /// </summary>
        private async Task<bool> CheckElnonoOpen(string location)
        {
            var openSomething = await CheckFileOpen(Path.Combine(location, "Elnono.exe"));
            if (!openSomething)
            {
                openSomething = await CheckFileOpen(Path.Combine(location, "Optimize.exe"));
            }

            return openSomething;
        }

        /// <summary>
        /// Counts the location as open when its executable is locked.
        /// </summary>
        private async Task<bool> CheckCNCOperatorOpen(string location)
        {
            return await CheckFileOpen(Path.Combine(location, "Optimize.exe"));
        }

        /// <summary>
        /// Opens the file for exclusive read/write access; FileShare.None makes this fail while any
        /// other process holds the file. A missing file counts as not open, and any IOException
        /// other than the one tested below is rethrown.
        /// </summary>
        private async Task<bool> CheckFileOpen(string file)
        {
            try
            {
                if (File.Exists(file))
                {
                    await using var stream = File.Open(file, FileMode.Open, FileAccess.ReadWrite,
                        FileShare.None);
                    stream.Close();
                }
            }
            catch (IOException ex)
            {
                // Compares only the low 16 bits of the HRESULT with 32, which this method treats
                // as "in use"; for example 0x80070020 masked with 0xFFFF gives 0x20, which is 32.
                if ((ex.HResult & 0xFFFF) == 32)
                    return true;
                throw;
            }

            return false;
        }

        /// <summary>
        /// Checkpoint called between steps; it throws only when IsCancelled has been set, whether
        /// or not the token has been cancelled.
        /// </summary>
        private void NeedCancel()
        {
            if (IsCancelled)
                throw new OperationCanceledException();
        }

        /// <summary>
        /// For each location, runs the three post-install tasks in order and reports 0, 1, 2 and 3
        /// of 3 around them; the counter starts again at 0 for every location.
        /// </summary>
        private async Task PostInstall(IEnumerable<ProductLocation> productLocations, CancellationToken token)
        {
            foreach (var dir in productLocations)
            {
                NeedCancel();
                await InstallerStep(Translations.PostInstallationSteps, 0, 3);
                await ConfigureStateFile(dir, token);
                await InstallerStep(Translations.PostInstallationSteps, 1, 3);
                await RemoveExtraFiles(dir);
                await InstallerStep(Translations.PostInstallationSteps, 2, 3);
                await ConfigureFirewall(dir);
                await InstallerStep(Translations.PostInstallationSteps, 3, 3);
            }
        }

        /// <summary>
        /// Only the two product kinds listed below keep a state file. A version 7 file is backed up
        /// and upgraded, and a fresh install also has its file filled with the user's choices. Any
        /// failure other than cancellation is logged and the install goes on with whatever the file
        /// already held.
        /// </summary>
        private async Task ConfigureStateFile(ProductLocation dir, CancellationToken token)
        {
            switch (dir.Product)
            {
                case Product.Elnono:
                case Product.CNCOperator:
                    try
                    {
                        var filePath = InstallParameters.Instance.StateDatFilePath(dir);
                        await SubStep(Translations.BackingUpStateDatFile, 0);

                        var version = InstallParameters.Instance.GetStateVersion(dir);
                        if (version == 7)
                        {
                            await SubStep(Translations.BackingUpStateDatFile, 50);

                            // The backup is the file's own path with .V7bak appended, and it
                            // overwrites any backup left by an earlier run.
                            File.Copy(filePath, $"{filePath}.V7bak", true);
                            await SubStep(Translations.BackingUpStateDatFile, 100);
                        }

                        if (version == 7 || dir.InstallMode == InstallMode.Install)
                        {
                            await SubStep(Translations.UpgradingStateDatFile, 0);

                            var stateFile = InstallParameters.Instance.GetStateDatFileLines(dir);
                            // Pads a short file to 26 lines so every V8Lines index can be written;
                            // the added entries are null, which the IsNullOrWhiteSpace checks
                            // below treat as unset.
                            if (stateFile.Length < 26)
                            {
                                Array.Resize(ref stateFile, 26);
                            }

                            await SubStep(Translations.UpgradingStateDatFile, 20);
                            // Outside the three listed country codes the inches flag is forced to
                            // False, overwriting any existing value; inside them the stored value
                            // is kept.
                            if (!new[] { "US", "CA", "UM" }.Contains(InstallParameters.Instance.SelectedCountry))
                            {
                                stateFile[StateUtil.V8Lines.IS_INCHES] = false.ToString();
                            }

                            // The country is filled in only when empty, so an existing value is
                            // kept over the selection.
                            if (string.IsNullOrWhiteSpace(stateFile[StateUtil.V8Lines.COUNTRY]))
                            {
                                stateFile[StateUtil.V8Lines.COUNTRY] = InstallParameters.Instance.SelectedCountry;
                            }

                            await SubStep(Translations.UpgradingStateDatFile, 40);

                            var darkModeString = stateFile[StateUtil.V8Lines.USE_DARK_MODE];
                            var darkModeSelected = InstallParameters.Instance.IsDarkMode;
                            // Dark mode is rewritten when missing, unparsable or different from
                            // the selection, so the selection wins; a stored value of "yes" fails
                            // TryParse and is replaced by True or False.
                            if (string.IsNullOrWhiteSpace(darkModeString) ||
                                !bool.TryParse(darkModeString, out var darkModeValue) ||
                                darkModeValue != darkModeSelected)
                            {
                                stateFile[StateUtil.V8Lines.USE_DARK_MODE] = darkModeSelected.ToString();
                            }

                            await SubStep(Translations.UpgradingStateDatFile, 60);

                            var language = stateFile[StateUtil.V8Lines.CULTURE];
                            var selectedLanguage = InstallParameters.Instance.SelectedLanguage;
                            // The culture takes the selection whenever the two differ, and falls
                            // back to en-US when nothing was selected; so a stored "fr-FR" with no
                            // selection becomes "en-US".
                            if (string.IsNullOrWhiteSpace(language) || selectedLanguage != language)
                            {
                                stateFile[StateUtil.V8Lines.CULTURE] = selectedLanguage ?? "en-US";
                            }

                            await SubStep(Translations.UpgradingStateDatFile, 80);
                            // Auto-maximize is set to False only when it has no value yet.
                            if (string.IsNullOrWhiteSpace(stateFile[StateUtil.V8Lines.AUTO_MAXIMIZE]))
                            {
                                stateFile[StateUtil.V8Lines.AUTO_MAXIMIZE] = false.ToString();
                            }

                            // Only while the company name still holds the placeholder text: the
                            // account token is used to ask the license server for the user's
                            // context claims, and the int_account_name claim, if present, becomes
                            // the company name.
                            if (stateFile[StateUtil.V8Lines.COMPANY_NAME] == "Your Company Name")
                            {
                                var accessToken = await ObvitecAccountLogin.Ref.GetToken();
                                using var userClient =
                                    new LicenseServerUserClient(
                                        "https://licensing.example/",
                                        accessToken, GetILogger<InstallerUtil>());
                                var companyName = (await userClient.ContextManager.GetContextAsync(token))
                                    .Claims.FirstOrDefault(s => s.Key == "int_account_name");
                                // FirstOrDefault returns a default pair when no claim matches, so
                                // a non-default Key shows that the claim was found.
                                if (companyName.Key != default)
                                {
                                    stateFile[StateUtil.V8Lines.COMPANY_NAME] = companyName.Value;
                                }
                            }

                            await SubStep(Translations.UpgradingStateDatFile, 99);
                            // The version is set last and written in the same WriteAllLines call
                            // as the upgraded lines, so the file on disk is marked 8 only together
                            // with them.
                            stateFile[StateUtil.V8Lines.VERSION] = "8";
                            File.WriteAllLines(filePath, stateFile);
                            await SubStep(Translations.UpgradingStateDatFile, 100);
                            await SubStep(Translations.BackingUpStateDatFile, 0);
                        }
                    }
                    catch (OperationCanceledException)
                    {
                        // Cancellation is passed on; the general catch below would otherwise
                        // swallow it and the install would carry on.
                        throw;
                    }
                    catch (Exception e)
                    {
                        Logger.Error(e, "PostInstall failed for {Location}; continuing with default preferences.", dir.Location);
                    }

                    break;
                case Product.PaperlessShop:
                default:
                    break;
            }
        }

        /// <summary>
        /// Deletes leftovers: top-level .exe.config and .exe.manifest files, the hash manifests
        /// that validation has finished with, and matching data libraries, symbols and the update
        /// utility in Utilities. Each failed deletion is logged and skipped, a failure while
        /// listing files is logged, and the stage ends by reporting 100.
        /// </summary>
        private async Task RemoveExtraFiles(ProductLocation dir)
        {
            try
            {
                await SubStep(Translations.RemovingExtraFiles, 0);

                var filesToRemove = new List<string>();
                filesToRemove.AddRange(
                    Directory.EnumerateFiles(dir.Location, "*.exe.config", SearchOption.TopDirectoryOnly));
                filesToRemove.AddRange(Directory.EnumerateFiles(dir.Location, "*.exe.manifest",
                    SearchOption.TopDirectoryOnly));
                // Only manifests that exist are added, so Delete is never attempted on one that
                // was not extracted.
                filesToRemove.AddRange(new[]
                {
                    Path.Combine(dir.Location, HashManifestFileName),
                    Path.Combine(dir.Location, "System", HashManifestFileName)
                }.Where(File.Exists));
                // The Utilities patterns are searched only when that folder exists, since
                // enumerating a missing folder would throw.
                if (Directory.Exists(Path.Combine(dir.Location, "Utilities")))
                {
                    filesToRemove.AddRange(Directory.EnumerateFiles(Path.Combine(dir.Location, "Utilities"),
                        "ElnonoData*.dll", SearchOption.TopDirectoryOnly));
                    filesToRemove.AddRange(Directory.EnumerateFiles(Path.Combine(dir.Location, "Utilities"),
                        "ElnonoData*.pdb", SearchOption.TopDirectoryOnly));
                    filesToRemove.AddRange(Directory.EnumerateFiles(Path.Combine(dir.Location, "Utilities"),
                        "UpdateUtility.exe", SearchOption.TopDirectoryOnly));
                }

                if (filesToRemove.Any())
                {
                    // Each file gets an integer share of the bar: three files give 33 each and
                    // reach 99 before the closing 100 below, while more than 100 files give a
                    // share of 0.
                    var percentCount = 100 / filesToRemove.Count;
                    var total = 0;
                    foreach (var configFile in filesToRemove)
                    {
                        try
                        {
                            await SubStep(string.Format(Translations.RemovingFileStep, configFile), total);
                            File.Delete(configFile);
                        }
                        catch (Exception e)
                        {
                            Logger.Error(e, "Error removing {0}", configFile);
                        }
                        finally
                        {
                            // Kept in finally so the percentage advances even when a deletion
                            // failed.
                            total += percentCount;
                            await SubStep(string.Format(Translations.RemovingFileStep, configFile), total);
                        }
                    }
                }
            }
            catch (Exception e)
            {
                Logger.Error(e, "Post install failed to remove old files");
            }

            await SubStep(Translations.RemovingExtraFiles, 100);
        }

        /// <summary>
        /// Chooses the rule set by product kind; an unknown kind throws, and since PostInstall does
        /// not catch it, that ends the install.
        /// </summary>
        private async Task ConfigureFirewall(ProductLocation location)
        {
            switch (location.Product)
            {
                case Product.Elnono:
                    await ConfigureElnonoFirewall(location);
                    break;
                case Product.PaperlessShop:
                    await ConfigurePaperlessShopFirewall(location);
                    break;
                case Product.CNCOperator:
                    await ConfigureOperatorFirewall(location);
                    break;
                default:
                    throw new ArgumentOutOfRangeException();
            }
        }

        /// <summary>
        /// Removes any existing rules named with the _In_443, _Out_443, _In_80 and _Out_80 suffixes
        /// and the plain name, then adds one rule for the executable. Progress fills this call's
        /// share of a bar split across ofSteps calls: 100 is cut into ofSteps*5 increments, and
        /// call number step starts at increment*5*(step-1). For step 2 of 2, steps=10, increment=10
        /// and offset=50, so it reports 60, 70, 80, 90 and 100.
        /// </summary>
        private async Task ConfigureFirewallRule(string name, string exe, string description, int step,
            int ofSteps)
        {
            var steps = ofSteps * 5;
            var increment = 100 / steps;
            var offset = increment * 5 * (step - 1);
            try
            {
                var in443Name = name + "_In_443";
                var out443Name = name + "_Out_443";

                // Run the firewall rule operations on a background thread so the UI thread
                // is never blocked.
                await Task.Run(async () =>
                {
                    // Each removal is tried separately, and a failure is only logged, so the
                    // remaining rules are still handled.
                    if (FirewallHelper.RuleExists(in443Name))
                    {
                        try
                        {
                            FirewallHelper.RemoveRule(in443Name);
                        }
                        catch (Exception e)
                        {
                            Logger.Error("Error removing " + in443Name + ": " + e.Message);
                        }
                    }

                    await SubStep(Translations.ConfiguringFirewall, (offset + increment));
                    if (FirewallHelper.RuleExists(out443Name))
                    {
                        try
                        {
                            FirewallHelper.RemoveRule(out443Name);
                        }
                        catch (Exception e)
                        {
                            Logger.Error("Error removing " + out443Name + ": " + e.Message);
                        }
                    }

                    await SubStep(Translations.ConfiguringFirewall, (offset + increment * 2));
                    var in80Name = name + "_In_80";
                    var out80Name = name + "_Out_80";

                    if (FirewallHelper.RuleExists(in80Name))
                    {
                        try
                        {
                            FirewallHelper.RemoveRule(in80Name);
                        }
                        catch (Exception e)
                        {
                            Logger.Error("Error removing " + in80Name + ": " + e.Message);
                        }
                    }

                    await SubStep(Translations.ConfiguringFirewall, (offset + increment * 3));
                    if (FirewallHelper.RuleExists(out80Name))
                    {
                        try
                        {
                            FirewallHelper.RemoveRule(out80Name);
                        }
                        catch (Exception e)
                        {
                            Logger.Error("Error removing " + out80Name + ": " + e.Message);
                        }
                    }

                    await SubStep(Translations.ConfiguringFirewall, (offset + increment * 4));
                    if (FirewallHelper.RuleExists(name))
                    {
                        try
                        {
                            FirewallHelper.RemoveRule(name);
                        }
                        catch (Exception e)
                        {
                            Logger.Error("Error removing " + name + ": " + e.Message);
                        }
                    }

                    // Added only after every removal attempt, including the attempt on a rule with
                    // this same name.
                    FirewallHelper.AddRule(name, exe, description);
                });
            }
            catch (Exception e)
            {
                // Any failure, including one from AddRule, is logged; progress still reaches the
                // end of this call's share below.
                Logger.Error(e);
            }

            await SubStep(Translations.ConfiguringFirewall, (offset + increment * 5));
        }

        /// <summary>
        /// Two rules share the bar: the first fills 0 to 50 and the second 50 to 100.
        /// </summary>
        private async Task ConfigureElnonoFirewall(ProductLocation location)
        {
            await SubStep(Translations.ConfiguringFirewall, 0);
            await ConfigureFirewallRule("Elnono",
                Path.Combine(location.Location, "Elnono.exe"),
                "Elnono", 1, 2);
            await ConfigureFirewallRule("Optimizer",
                Path.Combine(location.Location, "Optimize.exe"),
                "Elnono Optimizer", 2, 2);
        }

        /// <summary>
        /// A single rule, numbered 1 of 1, fills the whole bar from 20 to 100 in steps of 20.
        /// </summary>
        private async Task ConfigurePaperlessShopFirewall(ProductLocation location)
        {
            await SubStep(Translations.ConfiguringFirewall, 0);
            await ConfigureFirewallRule("PaperlessShop",
                Path.Combine(location.Location, "ElnonoAssemblyCutlistApp.exe"),
                "Elnono Paperless Shop", 1, 1);
        }

        /// <summary>
        /// A single rule fills the bar; the final report of 100 repeats the last value the rule
        /// already reported.
        /// </summary>
        private async Task ConfigureOperatorFirewall(ProductLocation location)
        {
            await SubStep(Translations.ConfiguringFirewall, 0);
            await ConfigureFirewallRule("CNCOperator",
                Path.Combine(location.Location, "Optimize.exe"),
                "Elnono CNC Operator", 1, 1);
            await SubStep(Translations.ConfiguringFirewall, 100);
        }

        /// <summary>
        /// Extracts the help package into a Help subfolder of each location, checking for
        /// cancellation before each one.
        /// </summary>
        private async Task InstallHelp(IEnumerable<ProductLocation> productLocations, CancellationToken token)
        {
            await InstallerStep(Translations.InstallingHelpDocs, 2, 3);
            // Progress<T> posts each report to the synchronization context captured when it is
            // built, or to the thread pool when there is none; Extraction then moves the event to
            // the dispatcher, and any error while reporting is swallowed so it cannot break
            // extraction.
            var pg = new Progress<ExtractionProgress>(async e =>
            {
                try
                {
                    await Extraction(e.Text, e.PercentageDone);
                }
                catch
                {
                    // ignored
                }
            });
            foreach (var location in productLocations)
            {
                NeedCancel();
                await FileExtractor.ExtractFileAsync(Path.Combine(Path.GetTempPath(), "ElnonoHelp.7z"),
                    Path.Combine(location.Location, "Help"), true, false, token,
                    pg);
            }
        }

        /// <summary>
        /// The data package is extracted only into locations of the main product being freshly
        /// installed; every location gets the folder-items package. The condition matches the one
        /// under which DownloadAsync and LoadFilesToTemp place the data package in the temp folder,
        /// so the file is there whenever this step needs it.
        /// </summary>
        private async Task InstallData(IEnumerable<ProductLocation> productLocations, CancellationToken token)
        {
            var pg = new Progress<ExtractionProgress>(async e =>
            {
                try
                {
                    await Extraction(e.Text, e.PercentageDone);
                }
                catch
                {
                    // ignored
                }
            });
            await InstallerStep(Translations.InstallingData, 3, 3);
            foreach (var location in productLocations)
            {
                if (location is { Product: Product.Elnono, InstallMode: InstallMode.Install })
                {
                    NeedCancel();
                    await FileExtractor.ExtractFileAsync(Path.Combine(Path.GetTempPath(), "ElnonoData.7z"),
                        location.Location, false, false, token, pg);
                }

                NeedCancel();
                await FileExtractor.ExtractFileAsync(Path.Combine(Path.GetTempPath(), "ElnonoFolderItems.7z"),
                    location.Location, false, false, token, pg);
            }
        }

        /// <summary>
        /// Unpacks the executables package once into a temp folder, then, for each location, copies
        /// that product's file list out of it, creating shortcuts where flagged, and extracts the
        /// System and Utilities packages in place. A required file missing from the unpacked set
        /// throws FileNotFoundException, which passes the filter below and ends the install; other
        /// per-file errors are written to the console and the loop moves on.
        /// </summary>
        private async Task InstallBinariesAsync(IEnumerable<ProductLocation> productLocations, CancellationToken token)
        {
            try
            {
                var pg = new Progress<ExtractionProgress>(async e =>
                {
                    try
                    {
                        await Extraction(e.Text, e.PercentageDone);
                    }
                    catch
                    {
                        // ignored
                    }
                });
                NeedCancel();
                // No progress object is passed here, so this unpack shows no extraction progress;
                // the copy loop below reports per file instead.
                await FileExtractor.ExtractFileAsync(Path.Combine(Path.GetTempPath(), "ElnonoExes.7z"),
                    Path.Combine(Path.GetTempPath(), "ElnonoExes"), true, false, token, null);
                NeedCancel();
                await InstallerStep(Translations.InstallingBinaries, 1, 3);

                foreach (var dir in productLocations)
                {
                    NeedCancel();
                    foreach (var executable in GetExes(dir))
                    {
                        NeedCancel();
                        try
                        {
                            await Extraction(executable.FileName, 0);
                            // Uses the ExecutableFile directly as a path segment, which relies on
                            // its implicit conversion to string.
                            var exe = Path.Combine(Path.GetTempPath(), "ElnonoExes", executable);
                            // Entries marked Required = false, such as the .pdb files, are skipped
                            // without error when they are absent.
                            if (!File.Exists(exe) && executable.Required)
                            {
                                throw new FileNotFoundException(string.Format(Translations.FileNotFound, executable.FileName), exe);
                            }

                            if (File.Exists(exe))
                            {
                                File.Copy(exe, Path.Combine(dir.Location, executable), true);
                            }

                            // The shortcut is created even when an optional file was not copied.
                            if (executable.CreateShortcut)
                            {
                                ShortcutsUtil.CreateShortcut(executable.Description,
                                    Path.Combine(dir.Location, executable), executable.ShortcutName);
                            }

                            await Extraction(executable.FileName, 100);
                        }
                        catch (Exception e) when (e is not FileNotFoundException)
                        {
                            Console.WriteLine(e);
                        }
                    }

                    NeedCancel();

                    // System files left by an earlier install may be read-only; clearing the flag
                    // first lets the extraction overwrite them.
                    MarkDirectoryNotReadOnly(Path.Combine(dir.Location, "System"));
                    await FileExtractor.ExtractFileAsync(Path.Combine(Path.GetTempPath(), "ElnonoSystem.7z"),
                        Path.Combine(dir.Location, "System"), true, true, token, pg);
                    NeedCancel();
                    await FileExtractor.ExtractFileAsync(Path.Combine(Path.GetTempPath(), "ElnonoUtilities.7z"),
                        Path.Combine(dir.Location, "Utilities"), true, false, token, pg);
                    NeedCancel();
                    InstallSketchupPlugin(dir, pg);
                    NeedCancel();
                    // Copies the running installer into Utilities as Updater.exe unless it is
                    // already running from that exact path, which also avoids copying a file onto
                    // itself; the .exe check skips the case where argument 0 is not an executable
                    // path.
                    var updaterLocation = Path.Combine(dir.Location, "Utilities", "Updater.exe");
                    var updater = Environment.GetCommandLineArgs().First();
                    if (updater.EndsWith(".exe"))
                    {
                        if (!File.Exists(updaterLocation) || updaterLocation != updater)
                            File.Copy(updater, updaterLocation, true);
                    }
                }
            }
            catch (Exception ex)
            {
                // Written to the console and rethrown, so Install's handlers clean up and report
                // it.
                Console.WriteLine(ex);
                throw;
            }
        }

        /// <summary>
        /// Extracts the binaries, then checks every installed file against the MD5 recorded at build time.
        /// A damaged download is re-fetched (online installs only) and the whole install re-verified,
        /// up to <see cref="MaxRedownloadAttempts"/> times, before the installer gives up on the file.
        /// </summary>
        private async Task InstallAndValidateBinariesAsync(List<ProductLocation> productLocations, CancellationToken token)
        {
            // attempt counts finished re-download rounds; the first validation pass runs with
            // attempt 0.
            var attempt = 0;
            while (true)
            {
                // Every round re-runs the full extraction and copy for all locations, not only for
                // the damaged files.
                await InstallBinariesAsync(productLocations, token);
                NeedCancel();

                await InstallerStep(Translations.ValidatingInstalledFiles, attempt, MaxRedownloadAttempts);
                var mismatches = await ValidateInstalledBinariesAsync(productLocations, token);
                if (mismatches.Count == 0)
                {
                    Logger.Info("Hash validation passed after {Redownloads} re-download round(s).", attempt);
                    await SubStep(Translations.ValidatingInstalledFiles, 100);
                    return;
                }

                Logger.Error("Hash validation failed for {Count} file(s) after {Redownloads} re-download round(s).",
                    mismatches.Count, attempt);
                foreach (var mismatch in mismatches)
                {
                    Logger.Error("  {Mismatch}", mismatch.ToString());
                }

                // Offline installs have nothing to fetch again, so they give up on the first
                // failed pass; online installs give up after MaxRedownloadAttempts rounds, which
                // with 3 means four validation passes at attempts 0 to 3.
                if (!InstallParameters.Instance.IsOnline || attempt == MaxRedownloadAttempts)
                {
                    await OnBinaryValidationFailed(mismatches, attempt, token);
                    return;
                }

                NeedCancel();
                // Fetches only the packages behind the bad files, with names compared
                // case-insensitively, so three bad System files fetch that package once.
                await RedownloadPackagesAsync(mismatches.Select(m => m.Package).Distinct(StringComparer.OrdinalIgnoreCase),
                    attempt + 1, token);
                NeedCancel();
                attempt++;
            }
        }

        /// <summary>
        /// Called once binary download and hash validation have both been exhausted, leaving the files on disk
        /// corrupt. The installer logs the bad files and stops the installation.
        /// </summary>
        private Task OnBinaryValidationFailed(IReadOnlyList<HashMismatch> mismatches, int redownloads,
            CancellationToken token)
        {
            // Not async: the throw happens as soon as this is called, the awaiting caller rethrows
            // it, and Install's general handler shows the message listing each bad package and
            // path.
            Logger.Error("Binary validation gave up after {Redownloads} re-download round(s) with {Count} bad file(s) ({Mode} install).",
                redownloads, mismatches.Count, InstallParameters.Instance.IsOnline ? "online" : "offline");
            throw new Exception(
                $"{mismatches.Count} installed file(s) failed hash validation: " +
                string.Join(", ", mismatches.Select(m => $"{m.Package}\\{m.RelativePath}")));
        }

        /// <summary>
        /// Re-reads each package's hash manifest and hashes the files the installer laid down; a file that is
        /// missing counts as a mismatch.
        /// </summary>
        private async Task<IReadOnlyList<HashMismatch>> ValidateInstalledBinariesAsync(
            IEnumerable<ProductLocation> productLocations, CancellationToken token)
        {
            // Executables are checked, for each location, against the manifest found in the temp
            // unpack folder using that product's file list; System files are checked against the
            // manifest extracted into that location's System folder. Executables absent from the
            // manifest are skipped with a warning, and a missing optional executable is not
            // counted.
            var mismatches = new List<HashMismatch>();

            // Executables live in the install folder itself; System\ travels in its own archive.
            var exeManifest = ReadHashManifest(Path.Combine(Path.GetTempPath(), "ElnonoExes", HashManifestFileName));
            foreach (var dir in productLocations)
            {
                NeedCancel();
                // Without an executables manifest, no executable is checked for any location.
                if (exeManifest != null)
                {
                    foreach (var executable in GetExes(dir))
                    {
                        NeedCancel();
                        if (!exeManifest.TryGetValue(executable.FileName, out var expected))
                        {
                            Logger.Warn("{FileName} is not listed in the ElnonoExes manifest; skipping validation.",
                                executable.FileName);
                            continue;
                        }

                        var installedPath = Path.Combine(dir.Location, executable.FileName);
                        if (!File.Exists(installedPath))
                        {
                            if (executable.Required)
                                mismatches.Add(new HashMismatch("ElnonoExes", executable.FileName, installedPath,
                                    expected, null));
                            continue;
                        }

                        await SubStep(string.Format(Translations.ValidatingFileStep, executable.FileName), 0);
                        var actual = await ComputeMd5Async(installedPath, token);
                        if (!string.Equals(actual, expected, StringComparison.OrdinalIgnoreCase))
                            mismatches.Add(new HashMismatch("ElnonoExes", executable.FileName, installedPath, expected,
                                actual));
                    }
                }

                NeedCancel();
                var systemDir = Path.Combine(dir.Location, "System");
                var systemManifest = ReadHashManifest(Path.Combine(systemDir, HashManifestFileName));
                // With no System manifest, that location's System files are skipped and the loop
                // moves on to the next location.
                if (systemManifest == null) continue;
                // Every manifest entry must exist on disk; files on disk that the manifest does
                // not list are ignored.
                foreach (var (relativePath, expected) in systemManifest)
                {
                    NeedCancel();
                    var installedPath = Path.Combine(systemDir, relativePath);
                    if (!File.Exists(installedPath))
                    {
                        mismatches.Add(new HashMismatch("ElnonoSystem", relativePath, installedPath, expected, null));
                        continue;
                    }

                    await SubStep(string.Format(Translations.ValidatingFileStep, relativePath), 0);
                    var actual = await ComputeMd5Async(installedPath, token);
                    if (!string.Equals(actual, expected, StringComparison.OrdinalIgnoreCase))
                        mismatches.Add(new HashMismatch("ElnonoSystem", relativePath, installedPath, expected, actual));
                }
            }

            return mismatches;
        }

        /// <summary>
        /// Parses a manifest whose lines end in a 32-character hex MD5 preceded by the relative path.
        /// Forward slashes in the path are turned into backslashes so callers can key this dictionary by the
        /// same relative path they are about to resolve on disk.
        /// </summary>
        private Dictionary<string, string>? ReadHashManifest(string manifestPath)
        {
            // A missing manifest returns null, which callers take as "skip validation" rather than
            // as a failure.
            if (!File.Exists(manifestPath))
            {
                Logger.Warn("No hash manifest at {ManifestPath}; skipping validation for that package.", manifestPath);
                return null;
            }

            var result = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
            foreach (var raw in File.ReadLines(manifestPath))
            {
                var line = raw.Trim();
                // A line needs more than 32 characters to hold a path as well as the hash; shorter
                // lines, blank ones included, are dropped without a warning.
                if (line.Length <= 32) continue;
                // Splits from the end of the line, so paths may contain spaces: "System/a b.dll"
                // followed by whitespace and a hash yields that path and the final 32 characters
                // as the hash.
                var hash = line[^32..];
                var path = line[..^32].TrimEnd();
                if (path.Length == 0 || !hash.All(Uri.IsHexDigit))
                {
                    Logger.Warn("Ignoring malformed manifest line in {ManifestPath}: {Line}", manifestPath, raw);
                    continue;
                }

                // Keys compare case-insensitively, as Windows paths do, and a repeated path keeps
                // the last hash listed for it.
                result[path.Replace('/', '\\')] = hash;
            }

            return result;
        }

        /// <summary>
        /// Returns uppercase hex from Convert.ToHexString; callers compare it case-insensitively,
        /// so manifests written in lowercase still match.
        /// </summary>
        private static async Task<string> ComputeMd5Async(string path, CancellationToken token)
        {
            // FileShare.ReadWrite: another process may be touching the file while we hash it.
            await using var stream = new FileStream(path, FileMode.Open, FileAccess.Read, FileShare.ReadWrite, 81920,
                useAsync: true);
            // A fresh MD5 instance is created for each file and disposed after hashing.
            using var md5 = MD5.Create();
            var hash = await md5.ComputeHashAsync(stream, token);
            return Convert.ToHexString(hash);
        }

        /// <summary>
        /// Re-fetches the given .7z packages into the temp dir and overwrites any stale copy, so the next
        /// InstallBinariesAsync pass extracts fresh data.
        /// </summary>
        private async Task RedownloadPackagesAsync(IEnumerable<string> packages, int attempt, CancellationToken token)
        {
            // Each package is saved under its usual temp name, so the next extraction pass and
            // Cleanup find it where they expect. A failed download is logged rather than thrown,
            // and the next validation pass decides whether the install goes on.
            await using var utils = new WebUtils();
            var progress = new Progress<EnhancedDownloadProgress>(async p =>
            {
                await OnlineDownload(p.Url, p.BytesReceived, p.TotalBytes, p.BytesPerSecond,
                    UpdateUtils.GetSpeed(p.BytesPerSecond));
            });
            var branch = BuildAttributes.Current.Branch;
            branch = branch.Replace("refs/heads/", "").TrimStart('/').TrimEnd('/');
            foreach (var package in packages)
            {
                NeedCancel();
                // The step text shows this round's number against the maximum, for example 2 of 3.
                await InstallerStep(
                    string.Format(Translations.RedownloadingDamagedFilesStep, attempt, MaxRedownloadAttempts),
                    attempt, MaxRedownloadAttempts);
                // Package names are the HashMismatch.Package values, so a mismatch from
                // "ElnonoSystem" fetches ElnonoSystem.7z from the branch folder.
                var url = $"/storage/updates/{branch}/{package}.7z";
                try
                {
                    var path =
                        await utils.DownloadFileAsync(url, progress, Path.Combine(Path.GetTempPath(), $"{package}.7z"),
                            token);
                    if (string.IsNullOrWhiteSpace(path) || !File.Exists(path))
                    {
                        // No exception from the downloader but nothing on disk: the next validation pass
                        // counts it as another failure.
                        Logger.Error("Re-download of {Url} produced no file; the next validation pass will fail again.", url);
                    }
                }
                catch (OperationCanceledException)
                {
                    throw;
                }
                catch (Exception e)
                {
                    Logger.Error(e, "Re-download of {Url} failed.", url);
                }
            }
        }

        /// <summary>
        /// For each folder matching the version pattern under the root's application subfolder,
        /// copies the .rbs plugin into its Plugins folder, overwriting an existing copy. Folders
        /// without a Plugins folder are skipped, and each copy reports the fixed percentage passed
        /// in along with the parent folder's name.
        /// </summary>
        private void InstallSketchupPluginInVersionFolders(string rbsFile, string rootPath, IProgress<ExtractionProgress> pg,
            int currentProgress)
        {
            var sketchUpDir = Path.Combine(rootPath, "Sketchup");
            if (Directory.Exists(sketchUpDir))
            {
                foreach (var dir in Directory.EnumerateDirectories(sketchUpDir, "SketchUp*"))
                {
                    NeedCancel();
                    var plugins = Path.Combine(dir, "Sketchup", "Plugins");
                    if (Directory.Exists(plugins))
                    {
                        File.Copy(rbsFile, Path.Combine(plugins, Path.GetFileName(rbsFile)), true);
                        Logger.Info("Installed Sketchup Plugin in " + Path.GetDirectoryName(dir));
                        pg.Report(new ExtractionProgress(currentProgress,
                            string.Format(Translations.InstallingSketchupPluginIn0,
                                Path.GetDirectoryName(dir))));
                    }
                }
            }
        }

        private void InstallSketchup8Plugin(string rbsFile, IProgress<ExtractionProgress> pg, int currentProgress)
        {
            // OpenSubKey returns null for a missing key, and ?. turns that into a skip; an empty
            // value or a folder that does not exist also skips the copy.
            if (Registry.LocalMachine.OpenSubKey(@"Software\Wow6432Node\Google\Google Sketchup 8\InstallLocation")
                    ?.GetValue("", "") is string sketchupInstallLocation &&
                !string.IsNullOrWhiteSpace(sketchupInstallLocation) && Directory.Exists(sketchupInstallLocation))
            {
                var plugins = Path.Combine(sketchupInstallLocation, "Plugins");
                if (Directory.Exists(plugins))
                {
                    // The copy is written under a fixed file name, overwriting any earlier copy.
                    File.Copy(rbsFile, Path.Combine(plugins, "Elnono.rbs"), true);
                    Logger.Info("Installed Sketchup Plugin in " + plugins);
                    pg.Report(new ExtractionProgress(currentProgress,
                        string.Format(Translations.InstallingSketchupPluginIn0, plugins)));
                }
            }
        }

        /// <summary>
        /// Stops at 100 when the Utilities folder holds no .rbs file. Otherwise it tries the
        /// roaming, machine-wide and local application data roots, then the location read from the
        /// registry, moving the bar in quarters from 0 to 100.
        /// </summary>
        private void InstallSketchupPlugin(ProductLocation dir, IProgress<ExtractionProgress> pg)
        {
            pg.Report(new ExtractionProgress(0, Translations.InstallingSketchupPlugin));
            var rbsFile = Path.Combine(
                dir.Location, "Utilities", "Elnono.rbs");
            if (!File.Exists(rbsFile))
            {
                pg.Report(new ExtractionProgress(100, Translations.InstallingSketchupPlugin));
                return;
            }

            InstallSketchupPluginInVersionFolders(rbsFile,
                Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), pg, 0);
            pg.Report(new ExtractionProgress(25, Translations.InstallingSketchupPlugin));
            InstallSketchupPluginInVersionFolders(rbsFile,
                Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), pg, 25);
            pg.Report(new ExtractionProgress(50, Translations.InstallingSketchupPlugin));
            InstallSketchupPluginInVersionFolders(rbsFile,
                Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), pg, 50);
            pg.Report(new ExtractionProgress(75, Translations.InstallingSketchupPlugin));
            InstallSketchup8Plugin(rbsFile, pg, 75);
            pg.Report(new ExtractionProgress(100, Translations.InstallingSketchupPlugin));
        }

        /// <summary>
        /// Writes the embedded packages to the temp folder under the names every later stage reads.
        /// The data package is added only when some location is a fresh install of the main
        /// product, which raises the total from 5 to 6, so the steps read 1/6 to 6/6 instead of 1/5
        /// to 5/5.
        /// </summary>
        private async Task LoadFilesToTemp(CancellationToken token)
        {
            var totalSteps = 5;
            var currentStep = 1;
            if (InstallParameters.Instance.Products.Any(s =>
                    s != null && s.Product == Product.Elnono && s.InstallMode == InstallMode.Install))
            {
                NeedCancel();
                // totalSteps is raised before the call, so this first report already shows the new
                // total of 6.
                await InstallerStep(Translations.PreparingData, currentStep++, ++totalSteps);
                await ResourceManager.ExtractResourceToFileAsync("ElnonoData.7z", null, true, token);
            }

            NeedCancel();
            await InstallerStep(Translations.PreparingData, currentStep++, totalSteps);
            await ResourceManager.ExtractResourceToFileAsync("ElnonoFolderItems.7z", null, true, token);
            NeedCancel();
            await InstallerStep(Translations.PreparingBinaries, currentStep++, totalSteps);
            await ResourceManager.ExtractResourceToFileAsync("ElnonoExes.7z", null, true, token);
            NeedCancel();
            await InstallerStep(Translations.PreparingBinaries, currentStep++, totalSteps);
            await ResourceManager.ExtractResourceToFileAsync("ElnonoSystem.7z", null, true, token);
            NeedCancel();
            await InstallerStep(Translations.PreparingBinaries, currentStep++, totalSteps);
            await ResourceManager.ExtractResourceToFileAsync("ElnonoUtilities.7z", null, true, token);
            NeedCancel();
            await InstallerStep(Translations.PreparingHelp, currentStep++, totalSteps);
            await ResourceManager.ExtractResourceToFileAsync("ElnonoHelp.7z", null, true, token);
        }

        /// <summary>
        /// Online counterpart of LoadFilesToTemp: fetches the data package from DataUrl and the
        /// other packages from the branch folder on the update server. A download that leaves no
        /// file stops the install with a translated connection error, while the URL is logged.
        /// </summary>
        private async Task DownloadAsync(CancellationToken token)
        {
            await using var utils = new WebUtils();
            var url = InstallParameters.Instance.DataUrl;
            var totalSteps = 5;
            var currentStep = 1;
            var progress = new Progress<EnhancedDownloadProgress>(async e =>
            {
                await OnlineDownload(e.Url,
                    e.BytesReceived,
                    e.TotalBytes,
                    e.BytesPerSecond, UpdateUtils.GetSpeed(e.BytesPerSecond));
            });

            // Shared by the two local functions so each download's result is checked right after
            // it completes, and the log names the URL that failed.
            string? currentPath = null;
            string currentUrl = "";

            void CheckResult()
            {
                if (string.IsNullOrWhiteSpace(currentPath) || !File.Exists(currentPath))
                {
                    Logger.Error("Failed to download " + currentUrl);
                    throw new Exception(Translations
                        .FailedToDownloadAFileFromTheInternetPleaseCheckYourConnectionAndTryAgainLater);
                }
            }

            // The other packages pass null as their destination; only the data package is given an
            // explicit temp path.
            async Task DownloadFileMessageAsync(string iUrl, string message, WebUtils iUtils)
            {
                NeedCancel();
                await InstallerStep(string.Format(Translations.Downloading0, message),
                    currentStep++, totalSteps);
                currentUrl = iUrl;
                currentPath = await iUtils.DownloadFileAsync(iUrl, progress, null, token);
                CheckResult();
            }

            // An empty DataUrl skips the data package even when a fresh install of the main
            // product is selected.
            if (!string.IsNullOrEmpty(url) &&
                InstallParameters.Instance.Products.Any(s =>
                    s != null && s.Product == Product.Elnono && s.InstallMode == InstallMode.Install))
            {
                NeedCancel();
                await InstallerStep(Translations.DownloadingData, currentStep++, ++totalSteps);
                currentUrl = url;
                currentPath = await utils.DownloadFileAsync(url,
                    progress, Path.Combine(Path.GetTempPath(), "ElnonoData.7z"), token);
                CheckResult();
            }

            var branch = BuildAttributes.Current.Branch;
            branch = branch.Replace("refs/heads/", "").TrimStart('/').TrimEnd('/');
            await DownloadFileMessageAsync($"/storage/updates/{branch}/ElnonoFolderItems.7z", "Data", utils);
            await DownloadFileMessageAsync($"/storage/updates/{branch}/ElnonoExes.7z", "Binaries",
                utils);
            await DownloadFileMessageAsync($"/storage/updates/{branch}/ElnonoSystem.7z", "Binaries",
                utils);
            await DownloadFileMessageAsync($"/storage/updates/{branch}/ElnonoUtilities.7z",
                "Binaries", utils);
            await DownloadFileMessageAsync($"/storage/updates/{branch}/ElnonoHelp.7z", "Help", utils);
        }

        /// <summary>
        /// Uses the embedded runtime installer when there is one, otherwise downloads it, then runs
        /// it with /install /passive /noRestart and waits for it to exit. Returns true only for
        /// exit code 0, and false when Start returns no process. Cancelling the token stops the
        /// wait but does not end the runtime installer.
        /// </summary>
        private async Task<bool> InstallNet8Async(CancellationToken token)
        {
            // Prefer the runtime installer embedded in this installer; download it otherwise.
            string? exe;
            if (ResourceManager.ResourceExists("windowsdesktop-runtime-8.0.29-win-x64.exe"))
            {
                exe = await ResourceManager.ExtractResourceToFileAsync("windowsdesktop-runtime-8.0.29-win-x64.exe",
                    null, true, token);
            }
            else
            {
                await using var utils = new WebUtils();
                var downloadProgress = new Progress<EnhancedDownloadProgress>(async progress =>
                {
                    await OnlineDownload(progress.Url,
                        progress.BytesReceived,
                        progress.TotalBytes,
                        progress.BytesPerSecond, UpdateUtils.GetSpeed(progress.BytesPerSecond));
                });
                exe = await utils.DownloadFileAsync(
                          "https://builds.dotnet.microsoft.com/dotnet/WindowsDesktop/8.0.29/windowsdesktop-runtime-8.0.29-win-x64.exe",
                          downloadProgress, null, token)
                      ?? string.Empty;
            }

            // An empty path, from a failed download, throws instead of trying to start nothing.
            if (string.IsNullOrWhiteSpace(exe))
            {
                throw new Exception("Could not find .NET 8");
            }

            await InstallerStep(Translations.InstallingNET8DesktopRuntime, 1, 2);
            var process = Process.Start(new ProcessStartInfo(exe)
            {
                UseShellExecute = true,
                Arguments = "/install /passive /noRestart",
                Verb = "runas"
            });
            if (process == null) return false;
            await process.WaitForExitAsync(token);
            await InstallerStep(Translations.InstallingNET8DesktopRuntime, 2, 2);
            return process.ExitCode == 0;
        }

        /// <summary>
        /// Each of the five events is raised only through the dispatcher helpers below, never
        /// directly from a worker thread.
        /// </summary>
        public event OnlineDownloadDelegate? OnOnlineDownload;

        public event SubStepDelegate? OnSubStep;

        public event ExtractionDelegate? OnExtraction;

        public event InstallerStepDelegate? OnInstallerStep;

        public event InstallationCompleteDelegate? OnInstallationComplete;

        /// <summary>
        /// BeginInvoke queues the handler at DataBind priority, and awaiting the returned operation
        /// waits until the handler has run; the subscriber list is read when it runs, not when it
        /// is queued.
        /// </summary>
        private async Task InstallationComplete(bool success, string message)
        {
            await _dispatcher.BeginInvoke(() =>
            {
                OnInstallationComplete?.Invoke(success, message);
            }, DispatcherPriority.DataBind);
        }

        /// <summary>
        /// Queues a stage report on the dispatcher and waits for handlers to run.
        /// </summary>
        private async Task InstallerStep(string stepName, int step, int totalSteps)
        {
            await _dispatcher.BeginInvoke(() => { OnInstallerStep?.Invoke(stepName, step, totalSteps); },
                DispatcherPriority.DataBind);
        }

        /// <summary>
        /// Queues a download report on the dispatcher and waits for handlers to run.
        /// </summary>
        private async Task OnlineDownload(string file, long downloaded, long size, double speed, string speedText)
        {
            await _dispatcher.BeginInvoke(() =>
                {
                    OnOnlineDownload?.Invoke(file, downloaded, size, speed, speedText);
                }, DispatcherPriority.DataBind
            );
        }

        /// <summary>
        /// Queues a per-file report on the dispatcher and waits for handlers to run.
        /// </summary>
        private async Task Extraction(string file, int percentDone)
        {
            await _dispatcher.BeginInvoke(() => { OnExtraction?.Invoke(file, percentDone); },
                DispatcherPriority.DataBind);
        }

        /// <summary>
        /// Queues a sub-step report on the dispatcher and waits for handlers to run.
        /// </summary>
        private async Task SubStep(string text, int percentDone)
        {
            await _dispatcher.BeginInvoke(() => { OnSubStep?.Invoke(text, percentDone); }, DispatcherPriority.DataBind);
        }

        /// <summary>
        /// Maps a product kind to its fixed list of files; the copy loop and hash validation both
        /// call it, so they cover the same files. Unknown kinds throw.
        /// </summary>
        public static IEnumerable<ExecutableFile> GetExes(ProductLocation location)
        {
            return location.Product switch
            {
                Product.Elnono=> ElnonoFiles(),
                Product.CNCOperator => OptimizeFiles(),
                Product.PaperlessShop => PaperlessShopFiles(),
                _ => throw new ArgumentOutOfRangeException(nameof(location.Product), location.Product, null)
            };
        }

        /// <summary>
        /// Plain strings convert implicitly to ExecutableFile entries; the initialiser entries add
        /// shortcut details or mark the .pdb files as optional.
        /// </summary>
        private static IEnumerable<ExecutableFile> ElnonoFiles()
        {
            return new List<ExecutableFile>
            {
                new() { FileName = "Elnono.exe", CreateShortcut = true, Description = "Elnono", ShortcutName = "Elnono" },
                "Elnono.deps.json",
                "Elnono.dll",
                "Elnono.dll.config",
                "Elnono.dll.manifest",
                "Elnono.dll.manifest",
                "Elnono.runtimeconfig.json",
                new ExecutableFile { FileName = "Elnono.pdb", Required = false },
                new ExecutableFile
                    { FileName = "Optimize.exe", CreateShortcut = true, Description = "Optimizer", ShortcutName = "Optimizer" },
                "Optimize.deps.json",
                "Optimize.dll",
                "Optimize.dll.config",
                "Optimize.runtimeconfig.json",
                new ExecutableFile { FileName = "Optimize.pdb", Required = false }
            };
        }

        /// <summary>
        /// The same executable as in the main product's list, here given its own shortcut name and
        /// description.
        /// </summary>
        private static IEnumerable<ExecutableFile> OptimizeFiles()
        {
            return new List<ExecutableFile>
            {
                new()
                {
                    FileName = "Optimize.exe", CreateShortcut = true, Description = "CNC Operator",
                    ShortcutName = "CNC Operator"
                },
                "Optimize.deps.json",
                "Optimize.dll",
                "Optimize.dll.config",
                "Optimize.runtimeconfig.json",
                new ExecutableFile { FileName = "Optimize.pdb", Required = false }
            };
        }

        /// <summary>
        /// A single executable and its companion files, with the .pdb marked as optional.
        /// </summary>
        private static IEnumerable<ExecutableFile> PaperlessShopFiles()
        {
            return new List<ExecutableFile>
            {
                new()
                {
                    FileName = "ElnonoAssemblyCutlistApp.exe",
                    CreateShortcut = true,
                    ShortcutName = "Paperless Shop",
                    Description = "Paperless Shop"
                },
                "ElnonoAssemblyCutlistApp.deps.json",
                "ElnonoAssemblyCutlistApp.dll",
                "ElnonoAssemblyCutlistApp.dll.config",
                "ElnonoAssemblyCutlistApp.runtimeconfig.json",
                new ExecutableFile { FileName = "ElnonoAssemblyCutlistApp.pdb", Required = false }
            };
        }

        /// <summary>
        /// Deletes the packages and the runtime installer from the temp folder. Any error ends the
        /// loop quietly, leaving the remaining files in place, because Cleanup also runs from error
        /// and cancel handlers that must not throw.
        /// </summary>
        private async Task Cleanup()
        {
            await InstallerStep("Cleaning up...", 0, 1);
            try
            {
                var files = new[]
                {
                    "ElnonoData.7z",
                    "ElnonoFolderItems.7z",
                    "ElnonoExes.7z",
                    "ElnonoSystem.7z",
                    "ElnonoUtilities.7z",
                    "ElnonoHelp.7z",
                    "windowsdesktop-runtime-8.0.29-win-x64.exe"
                };

                foreach (var file in files)
                {
                    var pth = Path.Combine(Path.GetTempPath(), file);
                    if (File.Exists(pth))
                    {
                        File.Delete(pth);
                    }
                }
            }
            catch
            {
                // ignored
            }
        }

        /// <summary>
        /// A lazy iterator: each folder, and any missing parents, is created only when its item is
        /// enumerated, which is why Install turns the result into a list at once.
        /// </summary>
        private IEnumerable<ProductLocation> CreateDirectories()
        {
            foreach (var item in InstallParameters.Instance.Products)
            {
                if (!Directory.Exists(item.Location))
                {
                    Directory.CreateDirectory(item.Location);
                }

                yield return item;
            }
        }
    }
}
