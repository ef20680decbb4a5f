using System.Globalization;
using System.Windows;
using Elnono.Login;
using GarmeVik.BaseClasses;
using GarmeVik.Pages;
using GarmeVik.Resources;
using GarmeVik.Utils;

namespace GarmeVik.ViewModels
{
    /// <summary>
    /// Country and language: the country decides which data is installed (and the state file's
    /// region), the language the installer's and the product's texts.
    /// </summary>
    public class CountryVM : BasePageViewModel
    {
        private RegionInfo? _selectedCountry;
        private Language? _selectedLanguage;
        private bool _busy;

        public CountryVM()
        {
            Title = Translations.CountryLanguage;
            SubTitle = Translations.PleaseSelectYourCountryAndLanguageToContinue;
            _nextVisible = Visibility.Visible;
            _previousVisible = Visibility.Visible;

            Countries = CultureInfo.GetCultures(CultureTypes.SpecificCultures)
                .Select(c => new RegionInfo(c.Name))
                .Where(r => r.TwoLetterISORegionName.Length == 2 && r.TwoLetterISORegionName.All(char.IsLetter))
                .DistinctBy(r => r.TwoLetterISORegionName)
                .OrderBy(r => r.DisplayName)
                .ToArray();
            string country = InstallParameters.Instance.SelectedCountry ?? RegionInfo.CurrentRegion.TwoLetterISORegionName;
            _selectedCountry = Countries.FirstOrDefault(r => r.TwoLetterISORegionName == country)
                               ?? Countries.FirstOrDefault(r => r.TwoLetterISORegionName == "US");
            _selectedLanguage = Languages.FirstOrDefault(l => l.Culture == InstallParameters.Instance.SelectedLanguage) ?? Languages[0];
        }

        public RegionInfo[] Countries { get; }

        public Language[] Languages => Language.Languages;

        public RegionInfo? SelectedCountry
        {
            get => _selectedCountry;
            set => SetField(ref _selectedCountry, value);
        }

        public Language? SelectedLanguage
        {
            get => _selectedLanguage;
            set => SetField(ref _selectedLanguage, value);
        }

        /// <summary>True while the country's data is looked up.</summary>
        public bool Busy
        {
            get => _busy;
            set => SetField(ref _busy, value);
        }

        protected override bool CanNextExecute(object parameter) => !Busy && SelectedCountry != null && SelectedLanguage != null;

        protected override void ExecuteNext(object parameter)
        {
            InstallParameters.Instance.SelectedCountry = SelectedCountry!.TwoLetterISORegionName;
            InstallParameters.Instance.SelectedLanguage = SelectedLanguage!.Culture;
            _ = GoNext(SelectedCountry.TwoLetterISORegionName);
        }

        /// <summary>Online, finds the country's data; then goes on as the welcome page does after this page.</summary>
        private async Task GoNext(string country)
        {
            Busy = true;
            try
            {
                if (InstallParameters.Instance.IsOnline)
                {
                    await using var utils = new WebUtils();
                    InstallParameters.Instance.DataUrl = await utils.GetDataUrl(country);
                }

                if (InstallParameters.Instance.SkipEula && (!InstallParameters.Instance.IsOnline || await ObvitecAccountLogin.Ref.IsLoggedIn()))
                    Page?.NavigationService?.Navigate(new ReadyPage());
                else
                    Page?.NavigationService?.Navigate(new LicenseAgreementPage());
            }
            catch (Exception e)
            {
                Logger.Error(e);
                Page?.NavigationService?.Navigate(new MiscPage(Translations.ConnectionError, e.Message));
            }
            finally
            {
                Busy = false;
            }
        }
    }
}
