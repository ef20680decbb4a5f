/*
 * Marks the license as read once the agreement text has been scrolled to its end.
 */
using GarmeVik.BaseClasses;
using GarmeVik.ViewModels;
using System.Windows.Controls;

namespace GarmeVik.Pages
{
    public partial class LicenseAgreementPage : InstallerPage<LicenseAgreementVM>
    {
        public LicenseAgreementPage( )
        {
            InitializeComponent( );
        }


        private void ScrollViewer_OnScrollChanged( object sender, ScrollChangedEventArgs e )
        {
            ScrollViewer scrollViewer = sender as ScrollViewer;

            // Bottom means the offset equals ScrollableHeight, e.g. 400 of 400; text that needs no
            // scrolling has both at zero, so it counts as read.
            if(scrollViewer.VerticalOffset >= scrollViewer.ScrollableHeight )
            {
                ViewModel.HasReadLicense = true;
            }
        }
    }
}
