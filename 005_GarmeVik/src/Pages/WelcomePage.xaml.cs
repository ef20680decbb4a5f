using GarmeVik.Models;
using GarmeVik.ViewModels;

namespace GarmeVik.Pages;

/// <summary>
/// Interaction logic for WelcomePage.xaml
/// </summary>
public partial class WelcomePage : BaseClasses.InstallerPage<WelcomeVM>
{
    public WelcomePage()
    {
        InitializeComponent();
    }
}
