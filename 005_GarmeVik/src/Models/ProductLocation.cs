/*
 * Pairs a Product with a location string and an InstallMode. The parameterless constructor leaves
 * all three at their defaults so they can be set through properties.
 */
namespace GarmeVik.Models
{
    public class ProductLocation
    {
        public ProductLocation() { }   
        public ProductLocation(Product product, string location, InstallMode mode)
        {
            Product = product;
            Location = location;
            InstallMode = mode;
        }
        public Product Product { get; set; }
        public string Location { get; set; }
        public InstallMode InstallMode { get; set; }
    }
}
