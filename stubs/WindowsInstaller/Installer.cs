// Stand-in for Windows Installer's COM library (WindowsInstaller.Installer), which can't be had here.
// It knows the products a run or test puts into Products, none by default.
using System.Collections;
using System.Collections.Generic;

namespace WindowsInstaller
{
    public interface Installer
    {
        StringList get_RelatedProducts(string upgradeCode);
        string get_ProductInfo(string product, string attribute);
    }

    public class StringList : List<string>
    {
    }

    public class InstallerClass : Installer
    {
        /// <summary>Installed products: upgrade code, product code and packed "Version" property.</summary>
        public static readonly List<string[]> Products = new List<string[]>();

        public StringList get_RelatedProducts(string upgradeCode)
        {
            StringList list = new StringList();
            foreach (string[] p in Products)
                if (string.Equals(p[0], upgradeCode, System.StringComparison.OrdinalIgnoreCase))
                    list.Add(p[1]);
            return list;
        }

        public string get_ProductInfo(string product, string attribute)
        {
            foreach (string[] p in Products)
                if (p[1] == product && attribute == "Version")
                    return p[2];
            throw new System.ArgumentException("Unknown product or property", attribute);
        }
    }
}
