/*
 * Reads a string value under HKEY_LOCAL_MACHINE through the Win32 registry API. It requests the
 * 64-bit registry view even from a 32-bit process. It returns null if the key cannot be opened or
 * the value cannot be read.
 */
using System;
using System.Runtime.InteropServices;
using System.Text;

namespace ixvarel {
    static class RegistryHelper {
       public static string GetHKLMRegistryValue64(string keyName, string valueName) {
        UIntPtr hkey = UIntPtr.Zero;
        try {
            // A nonzero result is a Win32 error code. QueryValue grants read access, and
            // WOW64_64Key selects the 64-bit view.
            int result = RegOpenKeyEx(HKEY_LOCAL_MACHINE, keyName, 0, (int)(RegSAM.QueryValue | RegSAM.WOW64_64Key), out hkey);
            if (result != 0)
                return null;

            uint type = 0;
            // datalen is the buffer size in bytes; the API overwrites it with the size actually
            // stored.
            uint datalen = 1024;
            StringBuilder ret = new StringBuilder((int)datalen);
            result = RegQueryValueEx(hkey, valueName, 0, ref type, ret, ref datalen);
            if (result != 0)
                return null;

            return ret.ToString();

        } finally {
            // The key handle is closed on every path once it was opened.
            if (hkey != UIntPtr.Zero)
                RegCloseKey(hkey);
        }
       }

        static UIntPtr HKEY_CURRENT_USER = new System.UIntPtr(0x80000001u);
        static UIntPtr HKEY_LOCAL_MACHINE = new System.UIntPtr(0x80000002u);

        enum RegSAM {
            QueryValue = 0x0001,
            WOW64_64Key = 0x0100
        }

        [DllImport("Advapi32.dll", CharSet = CharSet.Auto)]
        static extern int RegOpenKeyEx(
           UIntPtr hKey,
           string subKey,
           uint ulOptions,
           int samDesired,
           out UIntPtr phkResult);

        [DllImport("Advapi32.dll")]
        static extern int RegCloseKey(UIntPtr hKey);


        [DllImport("advapi32.dll")]
        static extern int RegQueryValueEx(
            UIntPtr hKey, 
            string valueName,
            int reserved,
            ref uint lpType,
            System.Text.StringBuilder lpData,
            ref uint lpcbData);

    }
}
