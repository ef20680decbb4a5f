/*
 * Handles the login control's result and decides which page comes next. A false result only
 * records LoggedIn. A true one loads license data, then either offers a retry or an error page
 * when no license is owned. Otherwise it routes to CountryPage, ReadyPage or LicenseAgreementPage,
 * depending on install state and SkipEula.
 */
using GarmeVik.BaseClasses;
using GarmeVik.Pages;
using GarmeVik.Resources;
using GarmeVik.Utils;
using System;
using System.Windows;
using Elnono.Login;

namespace GarmeVik.ViewModels
{
    public class LoginVM : BasePageViewModel
    {
        public LoginVM()
        {
            _nextVisible = Visibility.Collapsed;
            _previousVisible = Visibility.Visible;
        }

        private bool _loggedIn;

        public bool LoggedIn
        {
            get => _loggedIn;
            set => SetField(ref _loggedIn, value);
        }

        /// <summary>
        /// Each read creates a new command instance that wraps ExecuteLoggedIn.
        /// </summary>
        public BaseCommand<LoginVM, bool> LoggedInCommand => new BaseCommand<LoginVM, bool>(this, ExecuteLoggedIn);

        private void ExecuteLoggedIn(bool loggedIn)
        {
            LoggedIn = loggedIn;
            if (LoggedIn)
            {
                GoNext();
            }
        }

        /// <summary>
        /// Runs as async void from the command, and any exception, including one from
        /// SetAvailableInfo, is swallowed by the catch, leaving the current page in place.
        /// </summary>
        private async void GoNext()
        {
            try
            {
                await InstallParameters.Instance.SetAvailableInfo(GetILogger<LoginVM>());
                // An empty license array ends the flow here: Yes raises RetryLoginEvent for
                // subscribers to restart login, and No shows MiscPage with the same message.
                if (InstallParameters.Instance.AvailableLicenses.Length == 0)
                {
                    var tryAgainMessageBoxResult = MessageBox.Show(
                        string.Format(Translations.YouDoNotOwnElnono, ObvitecAccountLogin.Ref.GetUsernameFromCM()) + "\r\n" +
                        Translations.WouldYouLikeToTryAgain, 
                        Translations.LicensingError, 
                        MessageBoxButton.YesNo);
                    if (tryAgainMessageBoxResult == MessageBoxResult.Yes)
                    {
                        OnRetryLoginEvent();
                        return;
                    }
                    else
                    {
                        Page?.NavigationService?.Navigate(new MiscPage(Translations.LicensingError,
                            string.Format(Translations.YouDoNotOwnElnono, ObvitecAccountLogin.Ref.GetUsernameFromCM())));
                        return;
                    }
                }

                // A state version of 7 or lower is handled like a fresh install and goes through
                // CountryPage first.
                if (InstalledAlready.FreshInstall() || InstallParameters.Instance.GetStateVersion() <= 7)
                {
                    Page?.NavigationService?.Navigate(new CountryPage());
                }
                else
                {
                    if (InstallParameters.Instance.SkipEula)
                    {
                        Page?.NavigationService?.Navigate(new ReadyPage());
                    }
                    else
                    {
                        Page?.NavigationService?.Navigate(new LicenseAgreementPage());
                    }
                }
            }
            catch
            {
                // ignored
            }
        }

        /// <summary>
        /// Raised only when a user who owns no license chooses to try again.
        /// </summary>
        public event EventHandler RetryLoginEvent;

        protected virtual void OnRetryLoginEvent()
        {
            RetryLoginEvent?.Invoke(this, EventArgs.Empty);
        }
    }
}
