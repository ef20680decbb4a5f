/*
 * Builds the closing page from the result that InstallingVM left in InstallParameters. The
 * constructor picks success or failure text, and on success it names the products and the
 * available version. Finish, or the page load during an auto-update, may launch the first product.
 * It then exits with code 0.
 */
using GarmeVik.BaseClasses;
using GarmeVik.Pages;
using GarmeVik.Resources;
using GarmeVik.Utils;
using System;
using System.Windows;
using System.Diagnostics;
using System.IO;
using System.Linq;
using Elnono.Login.Utils;
using GarmeVik.Models;

namespace GarmeVik.ViewModels
{
    public class PostInstallVM : BasePageViewModel
    {
        public PostInstallVM()
        {
            Title = InitMessages();
            _closeVisibility = Visibility.Collapsed;
            _cancelVisible = Visibility.Visible;
            _cancelText = Translations.Finish;
        }

        /// <summary>
        /// Maps the product enum to its display name; any other value throws.
        /// </summary>
        private static string ProductText(ProductLocation product)
        {
            return product.Product switch
            {
                Product.Elnono => "Elnono",
                Product.PaperlessShop => "Paperless Shop",
                Product.CNCOperator => "CNC Operator",
                _ => throw new ArgumentOutOfRangeException()
            };
        }

        private string InitMessages()
        {
            if (InstallParameters.Instance.InstallSuccess == true)
            {
                _successVis = Visibility.Visible;
                var count = InstallParameters.Instance.Products.Count();
                // For example, one product gives "Elnono" and two give "Elnono and Paperless
                // Shop"; three or more name only the first, second and last product.
                if (count == 1)
                {
                    _productInstalledMessage = ProductText(InstallParameters.Instance.Products.First());
                }
                else if (count == 2)
                {
                    _productInstalledMessage = ProductText(InstallParameters.Instance.Products.First()) + " and " + ProductText(InstallParameters.Instance.Products.Last());
                }
                else
                {
                    _productInstalledMessage = $"{ProductText(InstallParameters.Instance.Products.First())},  {ProductText(InstallParameters.Instance.Products.Skip(1).First())}, and {ProductText(InstallParameters.Instance.Products.Last())}";
                }
                // Two products with at least one in Install mode give, for example, "Elnono and
                // CNC Operator have been successfully installed:", and with none in Install mode
                // the text says updated instead.
                _message = $"{_productInstalledMessage} {(count == 1 ? "has" : "have")} been successfully {(InstallParameters.Instance.Products.Any(s => s is { InstallMode: InstallMode.Install }) ? "installed:" : "updated:")}";
                _versionText = InstallParameters.Instance.AvailableProductVersion;
                return Translations.ThankYouForChoosingElnono;
            }
            else
            {
                // On failure the open-after checkbox starts unchecked, and the stored installer
                // message is placed into the failure text.
                _openAfterChecked = false;
                _productInstalledMessage = Translations.InstallationFailed;
                _message = string.Format(Translations.TheInstallationWasNotSuccessfulRN0RNPleaseClickFinishToCloseTheInstaller, InstallParameters.Instance.InstallMessage);
                return Translations.InstallationFailed;
            }
        }

        /// <summary>
        /// During an auto-update, Finish runs straight away, so the page closes without any user
        /// input.
        /// </summary>
        protected override void OnPageLoaded(InstallerPage page)
        {
            if (InstallParameters.Instance.AutoUpdate)
            {
                ExecuteCancel(null);
            }
        }

        private bool _openAfterChecked = true;
        /// <summary>
        /// The text is built from ProductInstalledMessage, so after a failure it contains the
        /// failure text.
        /// </summary>
        public string CheckboxText => string.Format(Translations.Open0AfterClosingTheInstaller, ProductInstalledMessage);
        public bool OpenAfterChecked
        {
            get => _openAfterChecked;
            set => SetField(ref _openAfterChecked, value);
        }

        private string _productInstalledMessage;
        public string ProductInstalledMessage
        {
            get => _productInstalledMessage;
            set => SetField(ref _productInstalledMessage, value);
        }

        private Visibility _successVis = Visibility.Collapsed;

        public Visibility SuccessVis
        {
            get => _successVis;
            // FailureVis is derived from this same field, so its change is announced as well.
            set
            {
                SetField(ref _successVis, value);
                OnPropertyChanged(nameof(FailureVis));
            }
        }

        /// <summary>
        /// Visible only on success and when UserSessionHelper does not report the logged-on user as
        /// a different user; it is evaluated again on each read.
        /// </summary>
        public Visibility CheckBoxVis => SuccessVis == Visibility.Visible && !UserSessionHelper.IsDifferentUser(UserSessionHelper.GetLoggedOnUser().Identity) ? Visibility.Visible : Visibility.Collapsed;

        public Visibility FailureVis => _successVis == Visibility.Visible ? Visibility.Collapsed : Visibility.Visible;

        private string _message;

        public string Message
        {
            get => _message;
            set => SetField(ref _message, value);
        }

        private string _versionText;

        public string VersionText
        {
            get => _versionText;
            set => SetField(ref _versionText, value);
        }

        protected override bool CanCancelExecute(object parameter)
        {
            return true;
        }

        /// <summary>
        /// Only the first product is launched, even when several were installed, using shell
        /// execute from its install folder; an unknown Product value throws before the exit is
        /// reached.
        /// </summary>
        protected override void ExecuteCancel(object parameter)
        {
            if (CheckBoxVis == Visibility.Visible && OpenAfterChecked)
            {
                var firstProduct = InstallParameters.Instance.Products.First();
                var exec = firstProduct.Product switch
                {
                    Product.Elnono => @"Elnono.exe",
                    Product.PaperlessShop => @"ElnonoAssemblyCutlistApp.exe",
                    Product.CNCOperator => @"Optimize.exe",
                    _ => throw new ArgumentOutOfRangeException()
                };

                Process.Start(new ProcessStartInfo()
                {
                    FileName = Path.Combine(firstProduct.Location, exec),
                    WorkingDirectory = firstProduct.Location,
                    UseShellExecute = true
                });
            }
            // The exit code is 0 after both outcomes, because this path also runs after a failed
            // install.
            Environment.Exit(0);
        }
    }
}
