/*
 * Runs one of three installer operations on a background task and mirrors its progress in two
 * progress bars. On page load it creates an InstallerUtil from the page's Dispatcher and
 * subscribes to its step, sub-step, extraction, download and completion events. It then starts
 * either the update-installer run, the finish-update run or a full install, depending on
 * InstallParameters flags. All three runs share one cancellation token. Step events drive the top
 * bar, and the other progress events drive the bottom bar. Completion stores the result in
 * InstallParameters and moves on to PostInstallPage.
 */
using System.ComponentModel;
using System.Windows;
using GarmeVik.BaseClasses;
using GarmeVik.Pages;
using GarmeVik.Resources;
using GarmeVik.Utils;
using System.Collections.ObjectModel;
using GarmeVik.Models;
using System.Threading;
using System.Threading.Tasks;
using System.Linq;

namespace GarmeVik.ViewModels
{
    public class InstallingVM : BasePageViewModel
    {
        public InstallingVM()
        {
            // The close button starts hidden and the bottom bar starts visible; the cancel button
            // itself is only made visible later for a full install.
            _closeVisibility = Visibility.Collapsed;
            Title = @"";
            _cancelText = Translations.Abort;
            _isBottomBarVisible = Visibility.Visible;
        }

        /// <summary>
        /// One source is shared by whichever installer run is started, and ExecuteCancel is the
        /// only place in this class that cancels it.
        /// </summary>
        private readonly CancellationTokenSource _cancellationTokenSource = new CancellationTokenSource();

        /// <summary>
        /// Closing the window goes through the same confirmation as the Abort button, and
        /// ExecuteCancel always vetoes the close.
        /// </summary>
        public override void OnClosing(CancelEventArgs e)
        {
            ExecuteCancel(e);
        }

        protected override void OnPageLoaded(InstallerPage page)
        {
            // Every handler is attached before Task.Run starts the work, so events raised early in
            // the run still reach this view model.
            _installerUtil = new InstallerUtil(page.Dispatcher);
            _installerUtil.OnInstallationComplete+= OnInstallationComplete;
            _installerUtil.OnExtraction += OnExtraction;
            _installerUtil.OnInstallerStep += OnStepChanged;
            _installerUtil.OnOnlineDownload+= OnOnlineDownload;
            _installerUtil.OnSubStep += OnSubStep;

            // UpdateInstaller takes priority if both flags are set, and only the plain install
            // path makes the Cancel button visible.
            if (InstallParameters.Instance.UpdateInstaller)
            {
                _installTask = Task.Run(() => _installerUtil.StartUpdateInstaller(_cancellationTokenSource.Token));
            }
            else if (InstallParameters.Instance.FinishUpdateInstaller)
            {
                _installTask = Task.Run(() => _installerUtil.FinishUpdateInstaller(_cancellationTokenSource.Token));
            }
            else
            {
                CancelVisible = Visibility.Visible;
                _installTask = Task.Run(() => _installerUtil.Install(_cancellationTokenSource.Token));
            }
        }

        /// <summary>
        /// Sizes are in bytes: for example, 5,000,000 downloaded of 20,000,000 fills a quarter of
        /// the bottom bar, labelled with speedText, while file and speed are not used.
        /// </summary>
        private void OnOnlineDownload(string file, long downloaded, long size, double speed, string speedText)
        {
            BottomBarText = speedText;
            BottomBarTotal = size;
            BottomBarProgress = downloaded;
            IsBottomBarIndeterminate = false;
        }

        /// <summary>
        /// The top bar turns indeterminate only when step equals totalSteps, so step 5 of 5 shows
        /// an indeterminate bar instead of a full one, while 4 of 5 shows four fifths.
        /// </summary>
        private void OnStepChanged(string stepName, int step, int totalSteps)
        {
            TopBarText = stepName;
            TopBarTotal = totalSteps;
            TopBarProgress = step;
            IsTopBarIndeterminate = step == totalSteps;
        }

        /// <summary>
        /// Extraction reports a percentage, so the total is reset to 100, replacing any byte size
        /// left by a download.
        /// </summary>
        private void OnExtraction(string file, int percentDone)
        {
            BottomBarText = file;
            BottomBarProgress = percentDone;
            BottomBarTotal = 100;
            IsBottomBarIndeterminate = false;
        }

        /// <summary>
        /// The bar stays indeterminate for every value except exactly 100, so 40 percent still
        /// shows as indeterminate.
        /// </summary>
        private void OnSubStep(string text, int percentDone)
        {
            BottomBarText = text;
            BottomBarProgress = percentDone;
            BottomBarTotal = 100;
            IsBottomBarIndeterminate = percentDone != 100;
        }

        /// <summary>
        /// The result and message are left in InstallParameters, where PostInstallVM reads them
        /// after the navigation.
        /// </summary>
        private void OnInstallationComplete(bool success, string message)
        {
            InstallParameters.Instance.InstallSuccess = success;
            InstallParameters.Instance.InstallMessage = message;
            Page.NavigationService?.Navigate(new PostInstallPage());
        }

        public ObservableCollection<SlideShowItem> SlideShowItems
        { 
            get => _slideShowItems; 
            set => SetObservableCollection(ref _slideShowItems, value);
        }

        protected override bool CanCancelExecute(object parameter)
        {
            return true;
        }

        /// <summary>
        /// Asking first means a No answer leaves the running task untouched; Yes cancels the shared
        /// token passed into the installer run.
        /// </summary>
        protected override void ExecuteCancel(object parameter)
        {
            var res = MessageBox.Show(Translations.CancellingTheInstallationMayLeaveYourSystemInAnUnstableStateAreYouSureYouWantToCancel, Translations.CancelInstallation, MessageBoxButton.YesNo, MessageBoxImage.Warning);
            if (res == MessageBoxResult.Yes)
            {
                _cancellationTokenSource.Cancel();
            }
            // The window stays open either way: on Yes to show the cancelled install, on No to go on.
            if (parameter is CancelEventArgs e)
            {
                e.Cancel = true;
            }
        }

        private InstallerUtil _installerUtil;
        private Task _installTask;
        /// <summary>
        /// The slides are chosen once, at construction: install slides if any product has
        /// InstallMode Install, otherwise update slides.
        /// </summary>
        private ObservableCollection<SlideShowItem> _slideShowItems = new ObservableCollection<SlideShowItem>(
            InstallParameters.Instance.Products.Any(s => s is { InstallMode: InstallMode.Install }) ? InstallParameters.Instance.InstallItems : InstallParameters.Instance.UpdateItems);
        /// <summary>
        /// Both bars start indeterminate with the Installing text until the first installer event
        /// updates them.
        /// </summary>
        private bool _isTopBarIndeterminate = true;

        public bool IsTopBarIndeterminate
        {
            get => _isTopBarIndeterminate;
            set => SetField(ref _isTopBarIndeterminate, value);
        }

        private string _topBarText = Translations.Installing;

        public string TopBarText
        {
            get => _topBarText;
            set => SetField(ref _topBarText, value);
        }

        private int _topBarTotal = 100;

        public int TopBarTotal
        {
            get => _topBarTotal;
            set => SetField(ref _topBarTotal, value);
        }

        private int _topBarProgress;

        public int TopBarProgress
        {
            get => _topBarProgress;
            set => SetField(ref _topBarProgress, value);
        }

        private Visibility _isBottomBarVisible;

        public Visibility IsBottomBarVisible
        {
            get => _isBottomBarVisible;
            set => SetField(ref _isBottomBarVisible, value);
        }

        private bool _isBottomBarIndeterminate = true;

        public bool IsBottomBarIndeterminate
        {
            get => _isBottomBarIndeterminate;
            set => SetField(ref _isBottomBarIndeterminate, value);
        }

        private string _bottomBarText = Translations.Installing;

        public string BottomBarText
        {
            get => _bottomBarText;
            set => SetField(ref _bottomBarText, value);
        }

        /// <summary>
        /// The total is a long so that download sizes in bytes fit; extraction and sub-step events
        /// set it back to 100.
        /// </summary>
        private long _bottomBarTotal = 100;

        public long BottomBarTotal
        {
            get => _bottomBarTotal;
            set => SetField(ref _bottomBarTotal, value);
        }

        private long _bottomBarProgress;

        public long BottomBarProgress
        {
            get => _bottomBarProgress;
            set => SetField(ref _bottomBarProgress, value);
        }
    }
}
