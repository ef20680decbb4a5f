/*
 * Installer page whose markup is paired with InstallingVM through the generic installer page base.
 */
using GarmeVik.BaseClasses;
using GarmeVik.ViewModels;

namespace GarmeVik.Pages
{
    public partial class InstallingPage : InstallerPage<InstallingVM>
    {
        public InstallingPage( )
        {
            InitializeComponent( );
        }
    }
}
