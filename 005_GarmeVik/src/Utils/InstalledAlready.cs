using Microsoft.Win32;
using GarmeVik.BaseClasses;
using GarmeVik.Models;
using System.Collections.Generic;
using System.IO;

namespace GarmeVik.Utils
{
    public class InstalledAlready
    {
        private static string IsInstalled(string key, string exe, string fallbackPath)
        {
            string path = Registry.LocalMachine.OpenSubKey(@"SOFTWARE\Elnono", false)?.GetValue(key) as string;

            if (path != null)
            {
                if (!Directory.Exists(path) || !File.Exists(Path.Combine(path, exe)))
                    return null;

                return path;
            }
            else
            {
                if (!File.Exists(Path.Combine(fallbackPath, exe)))
                    return null;

                return fallbackPath;
            }
        }

        public static string IsElnonoInstalled()
        {
            return IsInstalled("ElnonoLocation", "Elnono.exe", @"C:\Elnono");
        }

        public static string IsCNCOperatorInstalled()
        {
            return IsInstalled("CNCOperatorLocation", "Optimize.exe", @"C:\ElnonoCNCOperator");
        }

        public static string IsPaperlessShopInstalled()
        {
            return IsInstalled("PaperlessShopLocation", "ElnonoAssemblyCutlistApp.exe", @"C:\Elnono");
        }

        public static bool FreshInstall()
        {
            return IsElnonoInstalled() == null &&
                   IsCNCOperatorInstalled() == null &&
                   IsPaperlessShopInstalled() == null;
        }

        public static bool IsEverythingInstalled()
        {
            return IsElnonoInstalled() != null &&
                   IsCNCOperatorInstalled() != null &&
                   IsPaperlessShopInstalled() != null;
        }

        public static IEnumerable<ProductLocation> GetInstalledProducts()
        {
            var products = new List<ProductLocation>();

            if (IsElnonoInstalled() != null)
                products.Add(new ProductLocation(Product.Elnono, IsElnonoInstalled(), InstallMode.Update));

            if (IsCNCOperatorInstalled() != null)
                products.Add(new ProductLocation(Product.CNCOperator, IsCNCOperatorInstalled(), InstallMode.Update));

            if (IsPaperlessShopInstalled() != null)
                products.Add(new ProductLocation(Product.PaperlessShop, IsPaperlessShopInstalled(),
                    InstallMode.Update));

            return products;
        }
    }
}
