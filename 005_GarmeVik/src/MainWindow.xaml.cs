using System.ComponentModel;
using System.Windows;
using System.Windows.Input;
using System.Windows.Navigation;
using GarmeVik.BaseClasses;
using GarmeVik.Pages;

namespace GarmeVik;

/// <summary>
/// Shows the installer's pages in a frame, starting with the welcome page, with the current
/// page's title, bottom row and Next/Previous/Cancel commands, and hands Closing to its view model.
/// </summary>
public partial class MainWindow : Window
{
    public MainWindow()
    {
        InitializeComponent();
        PageFrame.Navigate(new WelcomePage());
    }

    private InstallerPage? CurrentPage => PageFrame.Content as InstallerPage;

    private void Frame_OnNavigated(object sender, NavigationEventArgs e)
    {
        // A Frame does not pass the window's Foreground on to its pages.
        CurrentPage?.SetResourceReference(ForegroundProperty, "ForegroundBrush");
        DataContext = CurrentPage?.ViewModel;
        BottomRow.Content = CurrentPage?.BottomRowContent;
    }

    protected override void OnClosing(CancelEventArgs e)
    {
        CurrentPage?.ViewModel.OnClosing(e);
        base.OnClosing(e);
    }

    private void Header_OnMouseLeftButtonDown(object sender, MouseButtonEventArgs e) => DragMove();

    private void CloseButton_OnClick(object sender, RoutedEventArgs e) => Close();
}
