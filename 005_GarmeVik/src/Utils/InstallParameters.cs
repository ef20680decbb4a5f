/*
 * Holds the installer's shared settings in one static instance: UI language, dark mode,
 * fresh-install status, target product locations, slideshow images, and the licenses and add-ons
 * fetched from the license server. Initialize sets dark mode and language first. They come from a
 * previous install's State.dat when one exists, and otherwise from the OS UI culture and the
 * Windows theme registry value. Initialize then records whether this is a fresh install and which
 * products to install or update. State.dat is newline-separated text whose first line is a version
 * number, and dark mode and culture are read only from version 8 or later, at the positions in
 * StateUtil.V8Lines. The CanInstall checks read the arrays that SetAvailableInfo fills, so it must
 * run first for their online answers to reflect the server.
 */
using System.Globalization;
using System.Linq;
using System.Reflection;
using System.Threading;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Media.Imaging;

using Microsoft.Extensions.Logging;
using Microsoft.Win32;

using GarmeVik.Models;

using Elnono.Login;

using BrameVel.LicenseServer.Client.User;
using GarmeVik.Attributes;
using BrameVel.LicenseServer.Core.REST;
using System.Collections.Generic;
using System;
using System.IO;

namespace GarmeVik.Utils
{
    /// <summary>
    /// Used through Instance; SetDarkMode reads Instance.IsDarkMode rather than this object's flag,
    /// so only the shared instance themes the app consistently.
    /// </summary>
    public class InstallParameters
    {
        private string? _selectedLanguage;

        /// <summary>
        /// Starts true, so the license checks use server data unless a caller marks the installer
        /// offline, in which case every CanInstall check returns true.
        /// </summary>
        private bool _isOnline = true;

        public static readonly InstallParameters Instance = new();

        public bool IsFreshInstall { get; set; } = true;

        /// <summary>
        /// The available versions default to the build attributes and the running installer
        /// assembly's version until a caller replaces them.
        /// </summary>
        public string AvailableVersion { get; set; } = BuildAttributes.Current.ElnonoAssemblyVersion;

        public string AvailableProductVersion { get; set; } = BuildAttributes.Current.ProductVersion;

        public AvailableAddOn[] AvailableAddOns { get; set; } = Array.Empty<AvailableAddOn>();

        public AvailableLicense[] AvailableLicenses { get; set; } = Array.Empty<AvailableLicense>();

        public string AvailableInstallerVersion { get; set; } = Assembly.GetExecutingAssembly().GetName().Version!.ToString();

        /// <summary>
        /// Evaluated when Instance is constructed: Install if no installed copy is detected,
        /// otherwise Update; Initialize replaces this list.
        /// </summary>
        public IEnumerable<ProductLocation> Products { get; set; } =
            new List<ProductLocation> {
                new (Product.Elnono, @"C:\Elnono",
                    InstalledAlready.IsElnonoInstalled() == null ? InstallMode.Install : InstallMode.Update)
            };

        /// <summary>
        /// Both decks stay empty until Initialize builds them.
        /// </summary>
        public List<SlideShowItem> UpdateItems { get; set; } = new ();
        public List<SlideShowItem> InstallItems { get; set; } = new ();
        public const string LicenseServerUrl = "https://license-server.example/";

        public bool IsOnline
        {
            get => _isOnline;
            set => _isOnline = value;
        }

        public string SelectedCountry { get; set; } = null!;

        public string SelectedLanguage
        {
            get => _selectedLanguage!;
            set
            {
                _selectedLanguage = value;

                // A blank value is still stored as is, but the UI culture then falls back to
                // en-US. The culture is set both as the thread default and on the current thread.
                var culture = CultureInfo.CreateSpecificCulture(string.IsNullOrWhiteSpace(value) ? "en-US" : value);
                CultureInfo.DefaultThreadCurrentUICulture = culture;
                Thread.CurrentThread.CurrentUICulture = culture;
            }
        }

        /// <summary>
        /// Maps the current UI culture's two-letter code to a supported entry: pl-PL gives "pl",
        /// while de-DE has no entry and gives "en". Returns the culture code, not the display name.
        /// </summary>
        private string GetCurrentCultureLanguage()
        {
            var language = Language.Languages.FirstOrDefault(s => s.Culture == CultureInfo.CurrentUICulture.TwoLetterISOLanguageName);

            if (language == null)
            {
                language = Language.Languages.First(s => s.Culture == "en");
            }

            return language.Culture;
        }



        public void Initialize(Application app = null!)
        {
            // Dark mode and language run before IsFreshInstall is stored, because each calls
            // FreshInstall itself and reads State.dat from the installed products.
            SetInitialDarkMode();
            SetInitialLanguage();
            IsFreshInstall = InstalledAlready.FreshInstall();

            IEnumerable<ProductLocation> products;
            if (!IsFreshInstall)
            {
                // On an update the product list detected on the machine is used as is.
                products = InstalledAlready.GetInstalledProducts();
            }
            else
            {
                // A fresh install targets the default folder in Install mode, whatever the
                // property initializer chose.
                products = new List<ProductLocation>
                {
                  new (Product.Elnono, @"C:\Elnono", InstallMode.Install )
                };
            }

            Products = products;

            // Without an app only IsDarkMode is set, and no theme resources are loaded.
            if (app != null)
                SetDarkMode(app);

            UpdateItems = GetUpdateItems().ToList();
            InstallItems = GetInstallItems().ToList();
        }

        /// <summary>
        /// Update deck: update-only slides followed by the five Universal slides shared with the
        /// install deck. Each image is loaded and frozen here.
        /// </summary>
        private SlideShowItem[] GetUpdateItems()
        {
            return [
                new SlideShowItem {Image = CreateFrozenImage("pack://application:,,,/Resources/SlideshowDeck/UpdateOnly/GarmeVik-Slide-3.png")},
                new SlideShowItem {Image = CreateFrozenImage("pack://application:,,,/Resources/SlideshowDeck/UpdateOnly/GarmeVik-Slide-4.png")},
                new SlideShowItem {Image = CreateFrozenImage("pack://application:,,,/Resources/SlideshowDeck/UpdateOnly/GarmeVik-Slide-5.png")},
                new SlideShowItem {Image = CreateFrozenImage("pack://application:,,,/Resources/SlideshowDeck/UpdateOnly/GarmeVik-Slide-7.png")},
                new SlideShowItem {Image = CreateFrozenImage("pack://application:,,,/Resources/SlideshowDeck/UpdateOnly/GarmeVik-Slide-8.png")},
                new SlideShowItem {Image = CreateFrozenImage("pack://application:,,,/Resources/SlideshowDeck/Universal/GarmeVik-Slide-9.png")},
                new SlideShowItem {Image = CreateFrozenImage("pack://application:,,,/Resources/SlideshowDeck/Universal/GarmeVik-Slide-10.png")},
                new SlideShowItem {Image = CreateFrozenImage("pack://application:,,,/Resources/SlideshowDeck/Universal/GarmeVik-Slide-11.png")},
                new SlideShowItem {Image = CreateFrozenImage("pack://application:,,,/Resources/SlideshowDeck/Universal/GarmeVik-Slide-12.png")},
                new SlideShowItem {Image = CreateFrozenImage("pack://application:,,,/Resources/SlideshowDeck/Universal/GarmeVik-Slide-13.png")},
            ];
        }

        /// <summary>
        /// Install deck: seven install-only slides, then the same Universal tail, twelve in all.
        /// </summary>
        private SlideShowItem[] GetInstallItems()
        {
            return [
                new SlideShowItem {Image = CreateFrozenImage("pack://application:,,,/Resources/SlideshowDeck/InstallingOnly/GarmeVik-Slide-1.png")},
                new SlideShowItem {Image = CreateFrozenImage("pack://application:,,,/Resources/SlideshowDeck/InstallingOnly/GarmeVik-Slide-2.png")},
                new SlideShowItem {Image = CreateFrozenImage("pack://application:,,,/Resources/SlideshowDeck/InstallingOnly/GarmeVik-Slide-3.png")},
                new SlideShowItem {Image = CreateFrozenImage("pack://application:,,,/Resources/SlideshowDeck/InstallingOnly/GarmeVik-Slide-4.png")},
                new SlideShowItem {Image = CreateFrozenImage("pack://application:,,,/Resources/SlideshowDeck/InstallingOnly/GarmeVik-Slide-5.png")},
                new SlideShowItem {Image = CreateFrozenImage("pack://application:,,,/Resources/SlideshowDeck/InstallingOnly/GarmeVik-Slide-7.png")},
                new SlideShowItem {Image = CreateFrozenImage("pack://application:,,,/Resources/SlideshowDeck/InstallingOnly/GarmeVik-Slide-8.png")},
                new SlideShowItem {Image = CreateFrozenImage("pack://application:,,,/Resources/SlideshowDeck/Universal/GarmeVik-Slide-9.png")},
                new SlideShowItem {Image = CreateFrozenImage("pack://application:,,,/Resources/SlideshowDeck/Universal/GarmeVik-Slide-10.png")},
                new SlideShowItem {Image = CreateFrozenImage("pack://application:,,,/Resources/SlideshowDeck/Universal/GarmeVik-Slide-11.png")},
                new SlideShowItem {Image = CreateFrozenImage("pack://application:,,,/Resources/SlideshowDeck/Universal/GarmeVik-Slide-12.png")},
                new SlideShowItem {Image = CreateFrozenImage("pack://application:,,,/Resources/SlideshowDeck/Universal/GarmeVik-Slide-13.png")},
            ];
        }

        /// <summary>
        /// If a previous install's State.dat is missing, older than version 8, or names an
        /// unsupported culture, GetStateLanguage returns null and the OS culture is used instead.
        /// </summary>
        public void SetInitialLanguage()
        {
            if (InstalledAlready.FreshInstall())
            {
                SelectedLanguage = GetCurrentCultureLanguage();
                return;
            }

            // With no installed product, the null location makes GetStateDatFile return null, and
            // GetStateVersion(null) returns null, so stateLanguage ends up null instead of this
            // throwing.
            string? stateLanguage = GetStateLanguage(GetInstalledStateProduct()!);
            SelectedLanguage = string.IsNullOrWhiteSpace(stateLanguage) ? GetCurrentCultureLanguage() : stateLanguage;
        }

        /// <summary>
        /// Prefers the main product's entry and falls back to the operator product, returning null
        /// when neither is installed. GetInstalledProducts may run twice.
        /// </summary>
        ProductLocation? GetInstalledStateProduct()
        {
            var location = InstalledAlready.GetInstalledProducts()
                .FirstOrDefault(s => s.Product == Product.Elnono);
            
            location ??= InstalledAlready.GetInstalledProducts()
                .FirstOrDefault(s => s.Product == Product.CNCOperator);

            return location;
        }
        /// <summary>
        /// Uses the same lookup as SetInitialLanguage: a parsable true/false in a version 8+
        /// State.dat wins, and anything else falls back to the Windows app theme.
        /// </summary>
        public void SetInitialDarkMode()
        {
            if (InstalledAlready.FreshInstall())
            {
                IsDarkMode = IsSystemDarkMode();
                return;
            }

            var next = GetStateDarkMode(GetInstalledStateProduct()!);
            IsDarkMode = next == null ? IsSystemDarkMode() : next.Value;
        }

        /// <summary>
        /// AppsUseLightTheme 0 returns true (dark). A value of 1, a missing key, a non-integer
        /// value, or any exception returns false (light).
        /// </summary>
        public bool IsSystemDarkMode()
        {
            try
            {
                // Get the current value from the registry
                using var key = Registry.CurrentUser
                    .OpenSubKey(@"Software\Microsoft\Windows\CurrentVersion\Themes\Personalize");
                var value = key?.GetValue("AppsUseLightTheme");

                if (value is int intValue)
                {
                    // Value 0 means dark mode, 1 means light mode
                    return intValue == 0;
                }
            }
            catch
            {
                // Ignored
            }

            return false;
        }

        /// <summary>
        /// Swaps the theme dictionary, then removes and re-adds the icon and diagram dictionaries,
        /// which places them after the new theme in MergedDictionaries.
        /// </summary>
        public void SetDarkMode(Application app)
        {
            var themePath = Instance.IsDarkMode ? "Themes/Dark/Dark.Theme.xaml" : "Themes/Light/Light.Theme.xaml";

            var themeUri = new Uri($"pack://application:,,,/WpfControlLibrary;component/{themePath}", UriKind.Absolute);
            var newThemeDictionary = new ResourceDictionary { Source = themeUri };

            // Remove any existing theme dictionary (we assume one of these two is active)
            int existingThemeIndex = -1;
            // Only the first entry whose Source contains either theme file name is taken, matching
            // by substring anywhere in the URI.
            for (int i = 0; i < app.Resources.MergedDictionaries.Count; i++)
            {
                ResourceDictionary? dict = app.Resources.MergedDictionaries[i];
                if (dict.Source != null)
                {
                    if (dict.Source.OriginalString.Contains("Light.Theme.xaml") || dict.Source.OriginalString.Contains("Dark.Theme.xaml"))
                    {
                        existingThemeIndex = i;
                        break;
                    }
                }
            }

            // If found, replace it; otherwise, add new theme
            if (existingThemeIndex >= 0)
            {
                // Add appends at the end, so existingThemeIndex still points at the old theme and
                // RemoveAt removes it rather than the new one.
                app.Resources.MergedDictionaries.Add(newThemeDictionary);
                app.Resources.MergedDictionaries.RemoveAt(existingThemeIndex);
            }
            else
            {
                app.Resources.MergedDictionaries.Add(newThemeDictionary);
            }

            // load icons

            var iconsSource = new Uri("pack://application:,,,/WpfControlLibrary;component/Icons/Icons.xaml", UriKind.Absolute);

            // Remove any existing icons resource
            var existingIconsResource = app.Resources.MergedDictionaries
            .FirstOrDefault(d => d.Source != null && d.Source.OriginalString.Contains("Icons.xaml"));
            // Only the first dictionary whose source contains Icons.xaml is removed. The same
            // substring rule applies to Diagrams.xaml below.
            if (existingIconsResource != null)
            {
                app.Resources.MergedDictionaries.Remove(existingIconsResource);
            }

            // Add the new icons resource
            app.Resources.MergedDictionaries.Add(new ResourceDictionary { Source = iconsSource });

            // load diagram colored for mode

            var diagramsSource = new Uri("pack://application:,,,/WpfControlLibrary;component/Icons/Diagrams.xaml", UriKind.Absolute);

            // Remove any existing diagrams resource
            var existingDiagramsResource = app.Resources.MergedDictionaries
                .FirstOrDefault(d => d.Source != null && d.Source.OriginalString.Contains("Diagrams.xaml"));
            if (existingDiagramsResource != null)
            {
                app.Resources.MergedDictionaries.Remove(existingDiagramsResource);
            }

            // Add the new diagrams resource
            app.Resources.MergedDictionaries.Add(new ResourceDictionary { Source = diagramsSource });
        }

        /// <summary>
        /// Reads the product's State.dat and delegates; a missing file becomes a null string, which
        /// the string overload turns into null.
        /// </summary>
        public bool? GetStateDarkMode(ProductLocation location)
        {
            return GetStateDarkMode(GetStateDatFile(location)!);
        }

        public bool? GetStateDarkMode(string stateDatFile)
        {
            // A null or unparsable version compares as false here, so files without a version 8+
            // header give null.
            if (GetStateVersion(stateDatFile) >= 8)  // V8 ...
            {
                string[] lines = stateDatFile.Split(Environment.NewLine);
                if (bool.TryParse(lines[StateUtil.V8Lines.USE_DARK_MODE], out bool value))
                {
                    return value;
                }
            }

            return null;
        }

        /// <summary>
        /// Returns null when the product has no State.dat.
        /// </summary>
        public string? GetStateLanguage(ProductLocation location)
        {
            return GetStateLanguage(GetStateDatFile(location)!);
        }

        public string? GetStateLanguage(string stateFile)
        {
            if (GetStateVersion(stateFile) >= 8)  // V8 ...
            {
                string[] lines = stateFile.Split(Environment.NewLine);
                // The culture line must equal a supported code exactly: "it" is returned, but
                // "it-IT" or "IT" gives null.
                string language = lines[StateUtil.V8Lines.CULTURE];

                var names = Language.Languages.Select(s => s.Culture);
                if (names.Contains(language))
                {
                    return language;
                }
            }

            return null;
        }

        /// <summary>
        /// Returns the version of the preferred installed product's State.dat, or null when there
        /// is none.
        /// </summary>
        public short? GetStateVersion()
        {
            return GetStateVersion(GetInstalledStateProduct()!);
        }

        public short? GetStateVersion(ProductLocation location)
        {
            return GetStateVersion(GetStateDatFile(location)!);
        }

        public short? GetStateVersion(string stateFile)
        {
            // Null or empty text skips parsing; a non-numeric first line also gives null. A file
            // starting with "8" gives 8.
            if (stateFile?.Length > 0)
            {
                string shortStr = stateFile.Split(Environment.NewLine).First();

                if (short.TryParse(shortStr, out short result))
                {
                    return result;
                }
            }

            return null;
        }

        /// <summary>
        /// Returns the State.dat path only when the file exists, so callers can treat null as no
        /// previous state.
        /// </summary>
        public string? StateDatFilePath(ProductLocation location)
        {
            if (location == null)
            {
                return null;
            }

            string path = Path.Combine(location.Location, "State.dat");

            return File.Exists(path) ? path : null;
        }

        /// <summary>
        /// Returns the state file's lines, or null when there is none.
        /// </summary>
        public string[]? GetStateDatFileLines(ProductLocation location)
        {
            string? state = GetStateDatFile(location);
            return state?.Split("\r\n");
        }

        /// <summary>
        /// Reads the whole file as one string; any IO exception from File.ReadAllText reaches the
        /// caller.
        /// </summary>
        public string? GetStateDatFile(ProductLocation location)
        {
            string? state = StateDatFilePath(location);

            return !string.IsNullOrWhiteSpace(state) ? File.ReadAllText(state) : null;
        }

        public bool IsDarkMode { get; set; }

        /// <summary>
        /// Does nothing offline. Online, it gets a login token, then fetches licenses and then
        /// add-ons with one client, disposed at the end of the block. Any failure is logged and
        /// swallowed, and properties not yet assigned keep their previous values, initially empty.
        /// So if only the add-on call fails, the fetched licenses are kept.
        /// </summary>
        public async Task SetAvailableInfo(ILogger logger)
        {
            try
            {
                if (IsOnline)
                {
                    string token = await ObvitecAccountLogin.Ref.GetToken();
                    using LicenseServerUserClient client = new(LicenseServerUrl, token, logger);

                    AvailableLicenses = await client.Licensing.GetAvailableLicensesAsync(CancellationToken.None);
                    AvailableAddOns = await client.Licensing.GetAvailableAddOnsAsync(CancellationToken.None);
                }
            }
            catch (Exception e)
            {
                logger.LogError(e, e.Message);
            }
        }

        /// <summary>
        /// Offline this is always true. Online, an add-on name containing "Paperless" is enough;
        /// otherwise a license name must contain it. The match is a case-sensitive substring test,
        /// and empty arrays after a failed fetch give false.
        /// </summary>
        public bool CanInstallPaperlessShop()
        {
            if (IsOnline)
            {
                if (!AvailableAddOns.Any(s => s.Name.Contains("Paperless")))
                {
                    return AvailableLicenses.Any(s => s.Name.Contains("Paperless"));
                }

                return true;
            }

            return true;
        }

        /// <summary>
        /// A license named "CNC Operator" contains "CNC", so it passes this check as well as
        /// CanInstallCNCOperator.
        /// </summary>
        public bool CanInstallElnono()
        {
            if (IsOnline)
            {
                return AvailableLicenses.Any(s => s.Name.Contains("Manufacturing") || s.Name.Contains("CNC") || s.Name.Contains("Enterprise"));
            }

            return true;
        }

        public bool CanInstallCNCOperator()
        {
            if (IsOnline)
            {
                return AvailableLicenses.Any(s => s.Name.Contains("Operator"));
            }

            return true;
        }


        public bool SkipEula { get; set; }

        public bool AutoUpdate { get; set; }

        /// <summary>
        /// Freezing makes the bitmap read-only, so WPF can use it from threads other than the one
        /// that created it.
        /// </summary>
        private static BitmapImage CreateFrozenImage(string uri)
        {
            var image = new BitmapImage(new Uri(uri));
            image.Freeze();
            return image;
        }

        public string DataUrl { get; set; } = null!;

        public string InstallMessage { get; set; } = null!;

        public bool? InstallSuccess { get; set; } = null;

        public bool UpdateInstaller { get; set; }

        public bool FinishUpdateInstaller { get; set; }
    }
}
