/*
 * Installer page whose markup is paired with PostInstallVM through the generic installer page
 * base.
 */
using GarmeVik.BaseClasses;
using GarmeVik.ViewModels;

namespace GarmeVik.Pages
{
    public partial class PostInstallPage : InstallerPage<PostInstallVM>
    {
        public PostInstallPage( )
        {
            InitializeComponent( );
        }
    }
}
