/*
 * Backs the product-selection step of the installer wizard. It reads the shared InstallParameters
 * singleton to preselect products and decide which options to show, and lets the user either tick
 * individual products or choose Update. On Next it writes the resulting product list back to that
 * singleton and navigates on. The Update flag and the three install flags exclude each other
 * through their setters. When online, two download sizes are fetched in the background and pushed
 * to the UI once both are known.
 */
using GarmeVik.BaseClasses;
using GarmeVik.Models;
using GarmeVik.Pages;
using GarmeVik.Resources;
using GarmeVik.Utils;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Input;

namespace GarmeVik.ViewModels
{
    public class ProductSelectorVM : BasePageViewModel
    {
        private Visibility _installElnonoVisibility;
        private Visibility _installOperatorVisibility = Visibility.Collapsed;
        private Visibility _installPaperlessVisibility = Visibility.Collapsed;

        private string _dataSize = "";
        private string _noDataSize = "";
        private bool _update;
        private bool _installElnono;
        private bool _installPaperlessShop;
        private bool _installCNCOperator;
        /// <summary>
        /// Each of these is true only when the matching InstalledAlready query returns null. They
        /// back the CanInstall properties and the "installed" indicators derived from them.
        /// </summary>
        private bool _canInstallElnono = InstalledAlready.IsElnonoInstalled() == null;
        private bool _canInstallPaperlessShop = InstalledAlready.IsPaperlessShopInstalled() == null;
        private bool _canInstallCNCOperator = InstalledAlready.IsCNCOperatorInstalled() == null;

        public ProductSelectorVM()
        {
            Title = Translations.Products;
            SubTitle = Translations.SelectTheProductsYouWantToInstall;
            _nextVisible = Visibility.Visible;
            _previousVisible = Visibility.Visible;

            // If any listed product is in Update mode, the page opens with Update checked and
            // every install box cleared. Otherwise each box is checked when that product already
            // appears in the list, so a list written earlier by ExecuteNext shows up again.
            if (InstallParameters.Instance.Products.Any(s => s.InstallMode == InstallMode.Update))
            {
                _update = true;
                _installElnono = false;
                _installPaperlessShop = false;
                _installCNCOperator = false;
            }
            else
            {
                _update = false;
                _installCNCOperator = InstallParameters.Instance.Products.Any(s => s.Product == Product.CNCOperator);
                _installElnono = InstallParameters.Instance.Products.Any(s => s.Product == Product.Elnono);
                _installPaperlessShop = InstallParameters.Instance.Products.Any(s => s.Product == Product.PaperlessShop);
            }
            // These visibilities are computed once here from InstallParameters. Nothing in this
            // class recalculates them later.
            _installElnonoVisibility = InstallParameters.Instance.CanInstallElnono() ? Visibility.Visible : Visibility.Collapsed;
            _installOperatorVisibility = InstallParameters.Instance.CanInstallCNCOperator() ? Visibility.Visible : Visibility.Collapsed;
            _installPaperlessVisibility = InstallParameters.Instance.CanInstallPaperlessShop() ? Visibility.Visible : Visibility.Collapsed;

            // This is fire-and-forget (async void). The constructor returns at once, and DataSize
            // and NoDataSize stay empty strings until the fetch completes, or for good if it is
            // skipped or fails.
            GetSizeValues();
        }

        public Visibility InstallElnonoVisibility
        {
            get => _installElnonoVisibility;
            set { SetField(ref _installElnonoVisibility, value); }
        }

        public Visibility InstallOperatorVisibility
        {
            get => _installOperatorVisibility;
            set { SetField(ref _installOperatorVisibility, value); }
        }

        public Visibility InstallPaperlessVisibility
        {
            get => _installPaperlessVisibility;
            set { SetField(ref _installPaperlessVisibility, value); }
        }

        /// <summary>
        /// Fetches two sizes: one for the data URL and one with a null URL. The data URL comes from
        /// InstallParameters when it is non-blank, and from GetDataUrl("US") otherwise. The whole
        /// method does nothing when offline.
        /// </summary>
        private async void GetSizeValues()
        {
            if (!InstallParameters.Instance.IsOnline)
                return;
            try
            {
                await using var utils = new WebUtils();
                string url = null;
                if (!string.IsNullOrWhiteSpace(InstallParameters.Instance.DataUrl))
                {
                    url = InstallParameters.Instance.DataUrl;
                }
                else
                {
                    url = await utils.GetDataUrl("US");
                }

                string size = null, smallSize = null;
                var attempts = 0;
                // Both size calls are retried together. The counter reaches 6 on the sixth
                // failure, which passes the "> 5" check and rethrows, so there are at most six
                // tries. The outer catch then logs the error and the sizes stay empty.
                while (true)
                {
                    try
                    {
                        size = await utils.GetDownloadSize(url);
                        smallSize = await utils.GetDownloadSize(null);
                        break;
                    }
                    catch
                    {
                        attempts++;
                        if (attempts > 5)
                            throw;
                    }
                }
                // Both values are assigned in a single dispatcher callback, so the bound
                // properties change together on the UI thread.
                await Application.Current.Dispatcher.BeginInvoke(() =>
                {
                    NoDataSize = smallSize;
                    DataSize = size;
                });
            }
            catch (Exception e)
            {
                Logger.Error(e);
            }
        }

        public string DataSize
        {
            get => _dataSize;
            set { SetField(ref _dataSize, value); }
        }

        public string NoDataSize
        {
            get => _noDataSize;
            set => SetField(ref _noDataSize, value);
        }

        /// <summary>
        /// Setting Update to true clears all three install flags before storing itself. Their
        /// setters only touch Update when given true, so this does not recurse. Setting Update to
        /// false leaves the install flags as they are.
        /// </summary>
        public bool Update
        {
            get => _update;
            set
            {
                if (value)
                {
                    InstallElnono = InstallPaperlessShop = false;
                    InstallCNCOperator = false;
                }
                SetField(ref _update, value);
            }
        }

        public bool InstallElnono
        {
            get => _installElnono;
            set
            {
                // Checking any product unchecks Update, which keeps the two modes exclusive from
                // this side as well.
                if (value)
                    Update = false;
                SetField(ref _installElnono, value);
            }
        }

        public bool InstallPaperlessShop
        {
            get => _installPaperlessShop;
            set
            {
                if (value)
                    Update = false;
                SetField(ref _installPaperlessShop, value);
            }
        }

        public bool InstallCNCOperator
        {
            get => _installCNCOperator;
            set
            {
                if (value)
                    Update = false;
                SetField(ref _installCNCOperator, value);
            }
        }

        /// <summary>
        /// The Installed visibility properties are computed and raise no notification of their own.
        /// Each setter therefore raises one for its dependent property after storing the value.
        /// </summary>
        public bool CanInstallElnono
        {
            get => _canInstallElnono;
            set
            {
                SetField(ref _canInstallElnono, value);
                OnPropertyChanged(nameof(ElnonoInstalledVisibility));
            }
        }

        /// <summary>
        /// The Update option is hidden on a fresh install.
        /// </summary>
        public Visibility UpdateVisible => InstallParameters.Instance.IsFreshInstall ? Visibility.Collapsed : Visibility.Visible;

        public Visibility ElnonoInstalledVisibility => !CanInstallElnono ? Visibility.Visible : Visibility.Collapsed;

        public bool CanInstallPaperlessShop
        {
            get => _canInstallPaperlessShop;
            set
            {
                SetField(ref _canInstallPaperlessShop, value);
                OnPropertyChanged(nameof(PaperlessShopInstalledVisibility));
            }
        }

        public Visibility PaperlessShopInstalledVisibility => !CanInstallPaperlessShop ? Visibility.Visible : Visibility.Collapsed;

        public bool CanInstallCNCOperator
        {
            get => _canInstallCNCOperator;
            set
            {
                SetField(ref _canInstallCNCOperator, value);
                OnPropertyChanged(nameof(CNCOperatorInstalledVisibility));
            }
        }

        public Visibility CNCOperatorInstalledVisibility => !CanInstallCNCOperator ? Visibility.Visible : Visibility.Collapsed;

        protected override bool CanNextExecute(object parameter)
        {
            // Next is enabled only when at least one product box or Update is checked.
            return InstallElnono || InstallPaperlessShop || InstallCNCOperator || Update;
        }

        protected override void ExecuteNext(object parameter)
        {
            // In Update mode the list is replaced with whatever InstalledAlready reports.
            // Otherwise a new list is built in a fixed order: Elnono, PaperlessShop, CNCOperator.
            // Elnono and PaperlessShop get the same folder, and CNCOperator gets its own. For
            // example, ticking Elnono and CNCOperator yields two Install entries.
            if (Update)
            {
                InstallParameters.Instance.Products = InstalledAlready.GetInstalledProducts();
            }
            else
            {
                var list = new List<ProductLocation>();
                if (InstallElnono)
                    list.Add(new ProductLocation(Product.Elnono, @"C:\Elnono", InstallMode.Install));
                if (InstallPaperlessShop)
                    list.Add(new ProductLocation(Product.PaperlessShop, @"C:\Elnono", InstallMode.Install));
                if (InstallCNCOperator)
                    list.Add(new ProductLocation(Product.CNCOperator, @"C:\ElnonoCNCOperator", InstallMode.Install));
                InstallParameters.Instance.Products = list;
            }

            // The country step is inserted only when DataUrl is null, the installer is online, and
            // Elnono is to be installed. Null entries are skipped. This is a plain null check,
            // unlike the whitespace check in GetSizeValues. Offline runs, updates, or a preset
            // DataUrl go straight to ReadyPage.
            if (InstallParameters.Instance.DataUrl is null && InstallParameters.Instance.IsOnline)
            {
                if (InstallParameters.Instance.Products.Any(s => s is not null && s.InstallMode == InstallMode.Install && s.Product == Product.Elnono))
                {
                    Page?.NavigationService?.Navigate(new CountryPage());
                    return;
                }
            }

            Page?.NavigationService?.Navigate(new ReadyPage());
        }

        /// <summary>
        /// The command is always executable and passes a fixed product page address to
        /// WebUtils.OpenUrl. A new command object is created on every read.
        /// </summary>
        public ICommand AboutElnono => new BaseCommand<ProductSelectorVM, object>(this, s => true, s => WebUtils.OpenUrl(@"https://www.vendor.example/products"));
    }
}
