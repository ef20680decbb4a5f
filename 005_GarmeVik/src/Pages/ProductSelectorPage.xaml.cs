/*
 * Installer page whose markup is paired with ProductSelectorVM through the generic installer page
 * base.
 */
using GarmeVik.BaseClasses;
using GarmeVik.ViewModels;

namespace GarmeVik.Pages
{
    public partial class ProductSelectorPage : InstallerPage<ProductSelectorVM>
    {
        public ProductSelectorPage( )
        {
            InitializeComponent( );
        }
    }
}
