/*
 * Shows the license text and lets the user continue to ReadyPage only after
 * AcceptedLicenseAgreement becomes true.
 */
using GarmeVik.BaseClasses;
using GarmeVik.Pages;
using GarmeVik.Resources;
using System.Text;
using System.Windows;

namespace GarmeVik.ViewModels
{
    public class LicenseAgreementVM : BasePageViewModel
    {
        public LicenseAgreementVM()
        {
            Title = Translations.LicenseAgreement;
            _nextVisible = Visibility.Visible;
            _previousVisible = Visibility.Visible;
        }

        private bool _acceptedLicenseAgreement;
        public bool AcceptedLicenseAgreement
        {
            get => _acceptedLicenseAgreement;
            set => SetField(ref _acceptedLicenseAgreement, value);
        }

        private bool _doesNotAccept = true;
        public bool DoesNotAccept
        {
            get => _doesNotAccept;
            set => SetField(ref _doesNotAccept, value);
        }

        /// <summary>
        /// The embedded resource bytes are decoded as UTF-8 once, when the view model is
        /// constructed.
        /// </summary>
        private string _licenseText = Encoding.UTF8.GetString(global::GarmeVik.Resource1.License);
        public string LicenseText
        {
            get => _licenseText;
            set => SetField(ref _licenseText, value);
        }

        private bool _hasReadLicense;

        public bool HasReadLicense
        {
            get => _hasReadLicense;
            set => SetField(ref _hasReadLicense, value);
        }
        /// <summary>
        /// Next stays disabled until the accept flag is set; DoesNotAccept and HasReadLicense take
        /// no part in this check.
        /// </summary>
        protected override bool CanNextExecute(object parameter)
        {
            return AcceptedLicenseAgreement;
        }

        protected override void ExecuteNext(object parameter)
        {
            Page?.NavigationService?.Navigate(new ReadyPage());
        }
    }
}
