using System.Windows;
using GarmeVik.Utils;

namespace GarmeVik;

/// <summary>
/// The installer's start: reads the command line, prepares the install parameters (theme,
/// language, installed products) and shows the main window on the welcome page.
/// </summary>
public partial class App : Application
{
    private void OnStartup(object sender, StartupEventArgs e)
    {
        // --AcceptEula skips the licence agreement page, --AutoUpdate runs through the pages
        // on its own. A last argument naming an existing file (the old installer, which
        // InstallerUtil.StartUpdateInstaller appends) is read by the welcome page, which then
        // finishes the installer's update.
        InstallParameters.Instance.SkipEula = e.Args.Contains("--AcceptEula", StringComparer.OrdinalIgnoreCase);
        InstallParameters.Instance.AutoUpdate = e.Args.Contains("--AutoUpdate", StringComparer.OrdinalIgnoreCase);
        InstallParameters.Instance.Initialize(this);

        MainWindow = new MainWindow();
        MainWindow.Show();
    }
}
