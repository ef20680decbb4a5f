/*
 * Forwards the login control's state changes to LoginVM. When the view model asks for a retry, it
 * logs out, restarts the login and shows an error page if that fails.
 */
using GarmeVik.BaseClasses;
using GarmeVik.Resources;
using GarmeVik.ViewModels;
using Elnono.Login;

namespace GarmeVik.Pages;

/// <summary>
///     Interaction logic for LoginPage.xaml
/// </summary>
public partial class LoginPage : InstallerPage<LoginVM>
{
    public LoginPage()
    {
        // ViewModel is read before InitializeComponent, so the base constructor must already have
        // set it.
        ViewModel.RetryLoginEvent += ViewModelOnRetryLoginEvent;
        InitializeComponent();
    }

    private async void ViewModelOnRetryLoginEvent(object sender, EventArgs e)
    {
        try
        {
            ObvitecAccountLogin.Ref.Logout();
            await loginControlElement.StartLoginAsync();
        }
        catch(Exception ex)
        {
            Logger.Error( ex );
            NavigationService?.Navigate(new MiscPage(Translations.Error, ex.Message ));
        }
        
    }

    

    private void LoginControl_OnLoginStateChanged(object sender, LoggedInEventArgs e)
    {
        ViewModel.LoggedInCommand.Execute(e.Status);
    }
}
