using System;
using System.IO;
using System.Reflection;

namespace CyteVoMigratorCore
{
    public static class PsaUtils
    {
        private static bool m_backupInitialized;

        /// <summary>
        /// The installed panel's version, or null where no panel is found: ixvarel's Config loads
        /// psacommon.dll from the panel's admin/bin folder and asks it.
        /// </summary>
        public static Version getPSAVersion()
        {
            return ixvarel.Config.getPSAVersion();
        }

        /// <summary>
        /// The panel's root folder (PRODUCT_ROOT_D); throws when the panel's key is missing.
        /// </summary>
        public static string getPSAInstallDir()
        {
            return psacommon.PSAConfig.ProductRootDirectory;
        }

        /// <summary>
        /// The backup engine's assemblies belong to the panel: once per process, an assembly not
        /// found beside the migrator is looked for in the panel's admin/bin folder.
        /// </summary>
        public static void InitBackup()
        {
            lock (typeof(PsaUtils))
            {
                if (m_backupInitialized)
                    return;
                AppDomain.CurrentDomain.AssemblyResolve += resolvePanelAssembly;
                m_backupInitialized = true;
            }
        }

        private static Assembly resolvePanelAssembly(object sender, ResolveEventArgs args)
        {
            string binDir = ixvarel.Config.ZalnotorBinDir;
            if (binDir == null)
                return null;
            string file = Path.Combine(binDir, new AssemblyName(args.Name).Name + ".dll");
            return File.Exists(file) ? Assembly.LoadFrom(file) : null;
        }
    }
}
