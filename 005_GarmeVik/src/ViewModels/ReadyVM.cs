/*
 * Backs the summary step shown before installation. It builds a text naming the products to
 * install, or the installed products to update when none is marked Install. When online and not
 * auto-updating, it starts a background download-size query, and Next stays disabled until that
 * size arrives. After the page loads it may redirect: to an error page when Elnono cannot be
 * installed, or straight to InstallingPage in auto-update mode.
 */
using GarmeVik.BaseClasses;
using GarmeVik.Models;
using GarmeVik.Pages;
using GarmeVik.Resources;
using GarmeVik.Utils;
using System;
using System.Diagnostics;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;

namespace GarmeVik.ViewModels
{
    public class ReadyVM : BasePageViewModel
    {
        private bool _isDownloadSizeSet;
        private string _installationText;
        /// <summary>
        /// Evaluated at field initialization, before the constructor body runs, from the list as it
        /// stands then.
        /// </summary>
        private bool _isUpdating = InstallParameters.Instance.Products.Any(s => s.InstallMode == InstallMode.Update);
        private Visibility _selectOtherProducts = Visibility.Collapsed;
        private Visibility _downloadVisibility = Visibility.Collapsed;
        private string _downloadSize = "";

        public ReadyVM()
        {
            Title = Translations.ReadyToInstall;

            _nextVisible = Visibility.Visible;
            _previousVisible = Visibility.Visible;

            ProductLocation[] products;
            // Install takes precedence: if any entry is Install, the text starts with Installing2
            // and lists every entry, including any Update ones. Only a list with no Install entry
            // falls back to the installed products and the Updating2 text.
            if (InstallParameters.Instance.Products.Any(s => s.InstallMode == InstallMode.Install))
            {
                _installationText = Translations.Installing2;
                products = InstallParameters.Instance.Products.ToArray();
            }
            else
            {
                _installationText = Translations.Updating2;
                products = InstalledAlready.GetInstalledProducts().ToArray();
            }

            // Each product name goes on its own line, indented by a tab. For example, [Elnono,
            // CNCOperator] gives the heading, then a line with a tab and Elnono, then a line with
            // a tab and CNCOperator.
            _installationText += Environment.NewLine + string.Join(Environment.NewLine, products.Select(s => $"\t{s.Product}"));
            if (InstallParameters.Instance.IsOnline && !InstallParameters.Instance.AutoUpdate)
            {
                DownloadVisibility = Visibility.Visible;
                _downloadSize = Translations.CalculatingDownloadSize;
                // Runs on a pool thread without being awaited. Errors are handled inside
                // SetDownloadSize through a retry prompt.
                Task.Run(SetDownloadSize).ConfigureAwait(false);
            }
            // && binds tighter than ||. The link shows when some entry is Update and not
            // everything is installed, or on a fresh install where CNCOperator or PaperlessShop
            // can still be installed.
            if (InstallParameters.Instance.Products.Any(s => s.InstallMode == InstallMode.Update) && !InstalledAlready.IsEverythingInstalled() ||
                InstallParameters.Instance.IsFreshInstall && (InstallParameters.Instance.CanInstallCNCOperator() || InstallParameters.Instance.CanInstallPaperlessShop()))
                SelectOtherProducts = Visibility.Visible;
        }

        protected override void OnPageLoaded(BaseClasses.InstallerPage page)
        {
#pragma warning disable CS4014
            // Queued on the dispatcher with a 50 ms delay, so any redirect happens after
            // OnPageLoaded has returned. The Elnono check wins over AutoUpdate.
            Application.Current.Dispatcher.BeginInvoke(async () =>
            {
                await Task.Delay(50);
                if (!InstallParameters.Instance.CanInstallElnono())
                    page?.NavigationService?.Navigate(new MiscPage(Translations.CannotInstallElnono, Translations.YouDoNotOwnElnono));

                else if (InstallParameters.Instance.AutoUpdate)
                    page?.NavigationService?.Navigate(new InstallingPage());
            });
#pragma warning restore CS4014
        }

        public bool IsUpdating
        {
            get => _isUpdating;
            set => SetField(ref _isUpdating, value);
        }

        public Visibility SelectOtherProducts
        {
            get => _selectOtherProducts;
            set => SetField(ref _selectOtherProducts, value);
        }

        public bool IsDownloadSizeSet
        {
            get => _isDownloadSizeSet;
            set => SetField(ref _isDownloadSizeSet, value);
        }

        private async Task SetDownloadSize()
        {
            await using var utils = new WebUtils();
            string url = null;
            // The URL stays null unless Elnono is being installed, in which case DataUrl is used,
            // and that may itself be null.
            if (InstallParameters.Instance.Products.Any(s => s != null && s.Product == Product.Elnono && s.InstallMode == InstallMode.Install))
                url = InstallParameters.Instance.DataUrl;
            string size;
            // Retries with no limit while the user answers Yes. Answering No shuts the application
            // down through the dispatcher, because this code runs off the UI thread.
            while (true)
            {
                try
                {
                    size = await utils.GetDownloadSize(url);
                    break;
                }
                catch (Exception)
                {
                    if (MessageBox.Show(Translations.ErrorConnectingToTheServerWouldYouLikeToRetry, Translations.ConnectionError,
                                     MessageBoxButton.YesNo, MessageBoxImage.Error) == MessageBoxResult.No)
                    {
                        Application.Current.Dispatcher.Invoke(() => Application.Current.Shutdown());
                        return;
                    }
                }
            }

            // IsDownloadSizeSet is what lets CanNextExecute return true when online and not
            // auto-updating.
            await Application.Current.Dispatcher.BeginInvoke(() =>
            {
                DownloadSize = size;
                IsDownloadSizeSet = true;
            });
        }

        public string InstallationText
        {
            get => _installationText;
            set => SetField(ref _installationText, value);
        }

        public Visibility DownloadVisibility
        {
            get => _downloadVisibility;
            set => SetField(ref _downloadVisibility, value);
        }

        public string DownloadSize
        {
            get => _downloadSize;
            set => SetField(ref _downloadSize, value);
        }

        public string Version => InstallParameters.Instance.AvailableProductVersion;

        protected override bool CanNextExecute(object parameter)
        {
            // Next is allowed when offline, during auto-update, or once the download size has been
            // set.
            if (!InstallParameters.Instance.IsOnline || IsDownloadSizeSet || InstallParameters.Instance.AutoUpdate) return true;
            return false;
        }

        protected override void ExecuteNext(object parameter)
        {
            Page?.NavigationService?.Navigate(new InstallingPage());
        }

        public BaseCommand<ReadyVM, object> ProductSelector => new BaseCommand<ReadyVM, object>(this, s => true,
                s => Page.NavigationService?.Navigate(new ProductSelectorPage()));

        /// <summary>
        /// Starts a shell-executed process for a fixed web address, so the system's default handler
        /// opens it.
        /// </summary>
        public BaseCommand<ReadyVM, object> ViewReleaseNotes => new BaseCommand<ReadyVM, object>(this, s => true, s =>
        {
            var psi = new ProcessStartInfo
            {
                FileName = @"https://google.com",
                UseShellExecute = true
            };
            Process.Start(psi);
        });
    }
}
