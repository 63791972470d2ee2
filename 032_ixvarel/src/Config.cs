/*
 * Supplies directory paths and a cached version used by the assembly loader and others.
 * WorkDirectory falls back to the calling assembly's directory. ZalnotorBinDir is derived from a
 * path in the local-machine registry. getPSAVersion loads a library from that directory and
 * invokes a static method through reflection, caching the first successful result in m_psaVersion.
 */
using System;
using System.IO;
using System.Reflection;
using Microsoft.Win32;

namespace ixvarel
{
    public class Config
    {
        public static string WorkDirectory
        {
            get 
            {
                if (string.IsNullOrEmpty(m_workDirectory))
                {
                    // GetCallingAssembly refers to the assembly that reads this getter, so the
                    // fallback can differ between callers.
                    return Path.GetDirectoryName(Assembly.GetCallingAssembly().Location);
                }
                else
                {
                    return m_workDirectory;
                }
            }
            set
            {
                // Null or empty clears the override. Any other value must be an existing
                // directory; otherwise the old value stays and an exception is thrown.
                if (!string.IsNullOrEmpty(value) && !Directory.Exists(value))
                {
                    throw new DirectoryNotFoundException(string.Format("Work directory '{0}' does not exists!", value));
                }
                else
                {
                    m_workDirectory = value;
                }
            }
        }

        public static string PMMSafeInstallDir
        {
            get
            {
                return null;
            }
        }

        public static string PMMInstallDir
        {
            get
            {
                string path = PMMSafeInstallDir;

                if (string.IsNullOrEmpty(path) || !Directory.Exists(path))
                {
                    throw new ApplicationException("Canot get PMM install directory!");
                }

                return path;
            }
        }

        public static string ZalnotorBinDir
        {
            get
            {
                string psaInstallDir = getPSAInstallDir();
                if (!string.IsNullOrEmpty(psaInstallDir))
                {
                    // Null when the registry value is missing or empty, so the resolver skips this
                    // directory.
                    return Path.Combine(psaInstallDir, @"admin/bin");
                }

                return null;
            }
        }

        /// <summary>
        /// Null when the key is absent or the read fails, including a non-string value whose cast
        /// throws.
        /// </summary>
        private static string getPSAInstallDir()
        {
                using (RegistryKey psaKey = Registry.LocalMachine.OpenSubKey(@"SOFTWARE\ZALNOTOR\PSA Config\Config"))
                {
                    if (null == psaKey)
                    {
                        return null;
                    }
                    try
                    {
                        return (string)psaKey.GetValue("PRODUCT_ROOT_D");
                    }
                    catch (Exception)
                    {
                        return null;
                    }
                }
        }

        /// <summary>
        /// Only a successful detection is cached; after any null outcome the next call repeats the
        /// registry read and the assembly load.
        /// </summary>
        public static Version getPSAVersion()
        {
            if (m_psaVersion != null)
                return m_psaVersion;

            string psaInstallDir = getPSAInstallDir();

            if (psaInstallDir == null)
            {
                Logger.Logger.Info("Zalnotor not detected");
                return null;
            }

            String psaCommonPath = Path.Combine(ZalnotorBinDir, "psacommon.dll");

            Assembly asm = null;

            try
            {
                    asm = Assembly.LoadFrom(psaCommonPath);

                    Type psaUtilsType = asm.GetType("psacommon.PSAUtils");
                    if (null == psaUtilsType)
                    {
                        Logger.Logger.Info(">>>Zalnotor not detected<<<");
                        return null;
                    }

                    Object version = psaUtilsType.InvokeMember(
                        "getPSAVersion", BindingFlags.Static | BindingFlags.InvokeMethod | BindingFlags.Public,
                        null, null, null);
                    if (null != version)
                    {
                        // Any return value whose type is not exactly System.Version counts as not
                        // detected.
                        if (version.GetType().FullName != "System.Version")
                        {
                            Logger.Logger.Info(">>>Zalnotor not detected<<<");
                            return null;
                        }

                        m_psaVersion = (Version)version;
                        Logger.Logger.Debug(string.Format(">>>Detected Zalnotor version ({0})<<<", m_psaVersion));

                        return m_psaVersion;
                    }
            }
            catch (Exception)
            {
                Logger.Logger.Info(">>>Zalnotor not detected<<<");
                return null;
            }

            // Reached when the invoked method returned null.
            Logger.Logger.Info(">>>Zalnotor not detected<<<");
            return null;
        }

        /// <summary>
        /// Null means no override, so WorkDirectory uses its fallback.
        /// </summary>
        private static string m_workDirectory = null;
        private static Version m_psaVersion = null;
    }
}
