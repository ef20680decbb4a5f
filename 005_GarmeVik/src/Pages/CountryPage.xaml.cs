using GarmeVik.BaseClasses;
using GarmeVik.ViewModels;

namespace GarmeVik.Pages;

/// <summary>
///     Interaction logic for CountryPage.xaml
/// </summary>
public partial class CountryPage : InstallerPage<CountryVM>
{
    public CountryPage()
    {
        InitializeComponent();
    }
}
