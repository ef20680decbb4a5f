/*
 * Message page; the title-and-message constructor builds its own MiscVM, as the login page does
 * for errors.
 */
using GarmeVik.BaseClasses;
using GarmeVik.ViewModels;

namespace GarmeVik.Pages
{
    /// <summary>
    /// Interaction logic for MiscPage.xaml
    /// </summary>
    public partial class MiscPage : InstallerPage<MiscVM>
    {
        public MiscPage()
        {
            InitializeComponent();
        }

        public MiscPage(String title, String message )
        {
            ViewModel = new MiscVM( title, message )
                        {
                            Page = this
                        };

            // DataContext is set before InitializeComponent so the markup's bindings resolve
            // against this view model.
            DataContext = ViewModel;
            InitializeComponent( );
        }

       
    }
}
