/*
 * Page whose markup is paired with ReadyVM through the generic installer page base.
 */
using GarmeVik.BaseClasses;
using GarmeVik.ViewModels;

namespace GarmeVik.Pages
{
    public partial class ReadyPage : InstallerPage<ReadyVM>
    {
        public ReadyPage( )
        {
            InitializeComponent( );
        }
    }
}
