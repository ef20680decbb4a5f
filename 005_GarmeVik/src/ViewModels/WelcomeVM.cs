/*
 * Drives the installer's first page. A background task checks for internet access, then decides
 * whether the installer must update itself, and otherwise loads slideshow images and checks
 * dependencies before enabling Next. Next either goes straight to the installing page for a
 * self-update or runs GoNext off the UI thread, which handles sign-in and license lookup and then
 * routes to the country, ready or license agreement page. InstallParameters.Instance carries the
 * flags that OnPageLoaded sets and ExecuteNext reads. Work runs on thread-pool threads, so UI and
 * bound-property changes go through the dispatcher.
 */
using Microsoft.IdentityModel.JsonWebTokens;
using Elnono.Login;
using GarmeVik.BaseClasses;
using GarmeVik.Models;
using GarmeVik.Pages;
using GarmeVik.Resources;
using GarmeVik.Utils;
using System;
using System.IO;
using System.Linq;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Net.Http.Json;
using System.Reflection;
using System.Security.Claims;
using System.Text;
using System.Text.Json;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Media.Imaging;

namespace GarmeVik.ViewModels
{
    public class WelcomeVM : BasePageViewModel
    {
        /// <summary>
        /// Backing field for CanNext, which gates the Next command; it stays false until a load
        /// path or GoNext turns it on.
        /// </summary>
        bool _canNext;

        /// <summary>
        /// Shown while the load-time checks are still running.
        /// </summary>
        string _message = Translations.CheckingDependencies;
        public WelcomeVM()
        {
            Title = "";
            // Sets the inherited visibility field so the Next button starts collapsed.
            _nextVisible = Visibility.Collapsed;
        }
        public string Message
        {
            get => _message;
            set => SetField(ref _message, value);
        }

        protected override void OnPageLoaded(InstallerPage page)
        {
            // Runs the whole load sequence on the thread pool so the page stays responsive. Any
            // exception escaping it shows an error box, logs it and ends the process with exit
            // code -1.
            Task.Run(async () =>
            {
                try
                {
                    // Yields true only when offline, after navigating to the no-internet page; the
                    // translated string is the label passed to the logging wrapper.
                    Task<bool> offlineCheck = LogFunctionAsync(async () =>
                    {
                        if (!await DependencyChecker.Instance.CheckIfOnline())
                        {
                            await page.Dispatcher.InvokeAsync(() => Page.NavigationService?.Navigate(new MiscPage(Translations.NoInternetAvailable, Translations.RequiresInternetMessage)));
                            return true;
                        }
                        return false;
                    }, Translations.CheckInternetConnection);

                    // Offline stops the sequence here, leaving the user on the no-internet page.
                    if (await offlineCheck)
                    {
                        return;
                    }
                    // Yields true when a self-update path was chosen, in which case the normal
                    // dependency flow is skipped.
                    bool updatingInstaller = await LogFunctionAsync(async () =>
                    {
                        if (InstallParameters.Instance.IsOnline)
                        {
                            // A stored session whose token has no account_id claim is logged out,
                            // so GoNext will ask for a fresh sign-in.
                            if (await ObvitecAccountLogin.Ref.IsLoggedIn())
                            {
                                var jwt = new JsonWebToken(await ObvitecAccountLogin.Ref.GetToken());
                                if (!jwt.TryGetClaim("account_id", out Claim? _))
                                {
                                    ObvitecAccountLogin.Ref.Logout();
                                }
                            }
                            // Skip(1) drops the executable path. For example, with arguments
                            // "Installer.exe C:\old\Installer.exe", args is
                            // ["C:\old\Installer.exe"]; if that file exists, this run finishes a
                            // previous self-update.
                            string[] args = Environment.GetCommandLineArgs().Skip(1).ToArray();
                            if (args.Length >= 1 && File.Exists(args[^1]))
                            {
                                await Page.Dispatcher.BeginInvoke(() =>
                                {
                                    Message = Translations.ClickNextToFinishUpdatingTheInstaller;
                                    CanNext = true;
                                });
                                InstallParameters.Instance.FinishUpdateInstaller = true;
                                return true;
                            }
                            // Only reached when no existing file was passed, so finishing an
                            // update takes precedence over starting a new one.
                            if (DependencyChecker.Instance.CheckForUpdatedInstaller())
                            {
                                await Page.Dispatcher.BeginInvoke(() =>
                                {
                                    Message = Translations.ANewInstallerIsAvailableToEnsureYouGetTheLatestVersionTheInstallerWillUpdateItself;
                                    CanNext = true;
                                });
                                InstallParameters.Instance.UpdateInstaller = true;
                                return true;
                            }
                        }
                        return false;
                    }, "OnPageLoaded").ConfigureAwait(false);

                    // Finishing an update always advances on its own; a newly available installer
                    // advances on its own only under AutoUpdate. ExecuteNext then sees the flag
                    // and opens the installing page.
                    if (InstallParameters.Instance.FinishUpdateInstaller || (updatingInstaller && InstallParameters.Instance.AutoUpdate))
                    {
                        await Page.Dispatcher.BeginInvoke(() => ExecuteNext(null));
                    }
                    // Returns even after auto-advancing, so dependency checks and image loading
                    // never run during a self-update.
                    if (updatingInstaller)
                    {
                        return;
                    }
                    // Not awaited, so images download while dependencies are checked.
                    LoadImagesFromServer();
                    await LogActionAsync(async () =>
                    {
                        // A failed dependency check shuts the application down with exit code -1.
                        if (!await DependencyChecker.Instance.CheckDependencies())
                        {
                            Application.Current.Dispatcher.Invoke(() => Application.Current.Shutdown(-1));
                            return;
                        }
                        // Under AutoUpdate the user is not asked to press Next.
                        if (InstallParameters.Instance.AutoUpdate)
                        {
                            await Page.Dispatcher.BeginInvoke(() => ExecuteNext(null));
                            return;
                        }
                        await Page.Dispatcher.BeginInvoke(() =>
                        {
                            Message = Translations.ThisInstallerWillGuideYouThroughInstallingOrUpdatingElnonoProducts;
                            CanNext = true;
                        });
                    }, "OnPageLoaded").ConfigureAwait(false);

                }
                catch (Exception ex)
                {
                    // Reached from a thread-pool thread, so the box is shown off the UI thread
                    // before the forced exit.
                    MessageBox.Show(Translations.TheInstallerEncounteredACriticalErrorAndNeedsToShutDown, Translations.Error, MessageBoxButton.OK, MessageBoxImage.Error);
                    Loggable.Logger.Error(ex, "Critical Error");
                    Environment.Exit(-1);
                }
            });
        }



        /// <summary>
        /// Fetches install and update slideshow images together and replaces the shared slideshow
        /// collections on the UI thread. Exceptions are caught and ignored, so the existing items
        /// stay in place on failure.
        /// </summary>
        private async void LoadImagesFromServer()
        {
            try
            {
                await LogActionAsync(async () =>
                {
                    Stream[] installImages, updateImages;
                    // Offline runs keep whatever slideshow items are already present.
                    if (!InstallParameters.Instance.IsOnline)
                    {
                        return;
                    }
                    await using(var utils = new WebUtils())
                    {
                        var installImagesTask = utils.GetSlideshowImages(InstallMode.Install);
                        var updateImagesTask = utils.GetSlideshowImages(InstallMode.Update);
                        // Blocks until both downloads finish before their results are read.
                        Task.WaitAll(installImagesTask, updateImagesTask);

                        installImages = installImagesTask.Result;
                        updateImages = updateImagesTask.Result;
                        await Page.Dispatcher.InvokeAsync(() =>
                        {
                            // A null or empty result keeps the existing install items rather than
                            // clearing them.
                            if (installImages?.Any() is true)
                            {
                                InstallParameters.Instance.InstallItems.Clear();
                                foreach (Stream image in installImages)
                                {
                                    BitmapImage bitmap = new BitmapImage();
                                    bitmap.BeginInit();
                                    bitmap.StreamSource = image;
                                    // OnLoad makes EndInit read the whole stream, which is why the
                                    // stream can be disposed right after. Freeze makes the bitmap
                                    // immutable so it can be used from other threads.
                                    bitmap.CacheOption = BitmapCacheOption.OnLoad;
                                    bitmap.EndInit();
                                    image.Dispose();
                                    bitmap.Freeze();

                                    InstallParameters.Instance.InstallItems.Add(new SlideShowItem() { Image = bitmap });
                                }

                            }
                            // Same rule for update images: only a non-empty result replaces the
                            // collection.
                            if (updateImages?.Any() is true)
                            {
                                InstallParameters.Instance.UpdateItems.Clear();
                                foreach (Stream image in updateImages)
                                {
                                    BitmapImage bitmap = new BitmapImage();
                                    bitmap.BeginInit();
                                    bitmap.StreamSource = image;
                                    bitmap.CacheOption = BitmapCacheOption.OnLoad;
                                    bitmap.EndInit();
                                    image.Dispose();
                                    bitmap.Freeze();


                                    InstallParameters.Instance.UpdateItems.Add(new SlideShowItem() { Image = bitmap });
                                }
                            }

                        });
                    }

                }, "LoadImagesFromServer").ConfigureAwait(false);
            }
            catch
            {

            }

        }

        /// <summary>
        /// The Next command is enabled exactly when CanNext is true.
        /// </summary>
        protected override bool CanNextExecute(object parameter) => CanNext;
        public bool CanNext
        {
            get => _canNext;
            set => SetField(ref _canNext, value);
        }

        protected override void ExecuteNext(object parameter)
        {
            // Either self-update flag bypasses login and licensing and goes straight to the
            // installing page.
            if(InstallParameters.Instance.UpdateInstaller || InstallParameters.Instance.FinishUpdateInstaller)
            {
                Page?.NavigationService?.Navigate(new InstallingPage());
                return;
            }
            // Disables Next while GoNext runs; GoNext's finally block turns it back on.
            CanNext = false;
            Task.Run(GoNext).ConfigureAwait(false);
        }

        private async Task GoNext()
        {
            try
            {
                // When online and not signed in, prompts for login. A failed login asks whether to
                // retry, and No ends the process. Either way GoNext calls itself again, so the
                // login check repeats until it passes.
                if (InstallParameters.Instance.IsOnline && !await ObvitecAccountLogin.Ref.IsLoggedIn())
                {
                    if (!await ObvitecAccountLogin.Ref.Login())
                    {
                        if (System.Windows.MessageBox.Show(Translations.YouMustLoginToUseThisInstallerTryAgain, Translations.LicensingError, MessageBoxButton.YesNo) is MessageBoxResult.No)
                        {
                            Environment.Exit(-1);
                        }
                    }
                    await GoNext();
                    return;
                }
                if (InstallParameters.Instance.IsOnline)
                {
                    // Loads license information for the signed-in account; an empty license list
                    // leads to the prompt below.
                    await InstallParameters.Instance.SetAvailableInfo(GetILogger<WelcomeVM>());
                    if (InstallParameters.Instance.AvailableLicenses.Length == 0)
                    {
                        MessageBoxResult result = MessageBox.Show($"{string.Format(Translations.YouDoNotOwnElnono, ObvitecAccountLogin.Ref.GetUsernameFromCM())}\r\n{Translations.WouldYouLikeToTryAgain}", Translations.LicensingError, button: MessageBoxButton.YesNo);
                        switch (result)
                        {
                            // Yes logs out and restarts GoNext, which leads back to the login
                            // prompt so another account can be used.
                            case MessageBoxResult.Yes:
                                ObvitecAccountLogin.Ref.Logout();
                                await GoNext();
                                return;
                            case MessageBoxResult.No:
                                // No offers to email the help desk. A failed send is retried for
                                // as long as the user agrees. A successful send opens a message
                                // page, while giving up leaves the user on this page with Next
                                // re-enabled by the finally block.
                                if (MessageBox.Show(Translations.SendHelpDeskQuestion, Translations.LicensingError, MessageBoxButton.YesNo) is MessageBoxResult.Yes)
                                {
                                    
                                    bool sendStatus = await SendHelpEmail();
                                    while (!sendStatus)
                                    {
                                        if(MessageBox.Show(Translations.EmailFailedToSendTryAgain, Translations.LicensingError, MessageBoxButton.YesNo) is MessageBoxResult.No)
                                        {
                                            break;
                                        }
                                        sendStatus = await SendHelpEmail();
                                    }
                                    if (sendStatus)
                                    {
                                        await Application.Current.Dispatcher.InvokeAsync(new Action(() =>
                                        {
                                            CanNext = true;
                                            _ = Page?.NavigationService?.Navigate(new MiscPage(Translations.LicensingError, Translations.HelpdeskSentSuccessMessage));
                                        }));
                                    }
                                    
                                }
                                else
                                {
                                    // Declining the help desk email shows the no-licenses message
                                    // on its own page.
                                    await Application.Current.Dispatcher.InvokeAsync(new Action(() =>
                                    {
                                        CanNext = true;
                                        _ = Page?.NavigationService?.Navigate(new MiscPage(Translations.LicensingError, string.Format(Translations.YouDoNotOwnElnono, ObvitecAccountLogin.Ref.GetUsernameFromCM())));
                                    }));
                                }
                                return;
                        }
                    }
                }
                // A fresh install, or a saved state version of 7 or lower, goes to the country
                // page. For example, version 7 goes there, while version 8 continues to the checks
                // below.
                if (InstalledAlready.FreshInstall() || InstallParameters.Instance.GetStateVersion() <= 7)
                {
                    
                    await Application.Current.Dispatcher.InvokeAsync(() =>
                    {
                        CanNext = true;
                        return Page?.NavigationService?.Navigate(new CountryPage());
                    });
                    return;
                }
                // Skipping the EULA applies only when offline or when signed in; otherwise the
                // license agreement page is shown.
                if (InstallParameters.Instance.SkipEula && (!InstallParameters.Instance.IsOnline || await ObvitecAccountLogin.Ref.IsLoggedIn()))
                {
                    
                    await Application.Current.Dispatcher.InvokeAsync(() =>
                    {
                        CanNext = true;
                        return Page?.NavigationService?.Navigate(new ReadyPage());
                    });
                    return;
                }
                
                await Application.Current.Dispatcher.InvokeAsync(() =>
                {
                    CanNext = true;
                    return Page?.NavigationService?.Navigate(new LicenseAgreementPage());
                });
            }
            catch(Exception ex)
            {
                Loggable.Logger.Error(ex);
            }
            finally
            {
                // Runs after every path, including errors and returns from recursive calls, so
                // Next always ends up enabled.
                await Application.Current.Dispatcher.InvokeAsync(() =>
                {
                    CanNext = true;
                });
            }

        }

        /// <summary>
        /// Builds a help desk message from the current token's claims and posts it as JSON. It
        /// throws when no token is stored and returns whether the post got a success status.
        /// </summary>
        private async Task<bool> SendHelpEmail()
        {
            string? token = await ObvitecAccountLogin.Ref.GetToken();
            if (token is null)
            {
                throw new Exception("No account logged in");
            }

            var jwt = new JsonWebToken(token);
            // Missing claims leave their variable null, and the body then shows N/A or UNK in
            // their place.
            jwt.TryGetClaim("email", out Claim? emailClaim);
            jwt.TryGetClaim("name", out Claim? nameClaim);
            jwt.TryGetClaim("account_id", out Claim? accountIdClaim);
            jwt.TryGetClaim("accounts_list", out Claim? listClaim);
            jwt.TryGetClaim("profile", out Claim? profileClaim);
            string? sfAccountId = ObvitecAccountLogin.Ref.GetSfAccountId();
            // Each body line is padded so the values line up in one column.
            StringBuilder extraText = new StringBuilder();
            extraText.AppendLine($"Logged In Flex Account: {accountIdClaim?.Value ?? "N/A"}");
            
            extraText.AppendLine($"Logged in SF Account:   {sfAccountId ?? "N/A"}");
            extraText.AppendLine($"Email:                  {emailClaim?.Value ?? "UNK"}");
            extraText.AppendLine($"User:                   {nameClaim?.Value ?? "UNK"}");
            if (profileClaim != null)
            {
                extraText.AppendLine($"Profile:\r\n{profileClaim.Value}");
            }

            extraText.AppendLine($"Installer Version:      {Assembly.GetExecutingAssembly().GetName().Version}");

            // Reply-To uses the user's email claim when present and otherwise falls back to the
            // fixed help desk address; the sender name falls back to "Unknown User".
            Email message = new Email()
            {
                ReplyTo = new EmailAddress { Email = emailClaim?.Value ?? "helpdesk@vendor.example", Name = nameClaim?.Value ?? "Unknown User" },
                Sender = new EmailAddress { Email = "helpdesk@vendor.example", Name = nameClaim?.Value ?? "Unknown User" },
                Subject = "Could not find licenses associated with account.",
                Body = extraText.ToString()
            };
            using HttpClient client = new HttpClient();
            // IsSuccessStatusCode is true only for 2xx responses, so any other status makes the
            // caller offer a retry.
            var postResult = await client.PostAsJsonAsync("https://notification.vendor.example/api/api/SendMailServerless", message);
            return postResult.IsSuccessStatusCode;
        }

        
    }
}
