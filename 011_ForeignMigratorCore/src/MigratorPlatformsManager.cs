using System;
using System.Collections.Generic;
using System.IO;
using System.Reflection;

namespace ForeignMigratorCore
{
    /// <summary>
    /// Finds the platform plug-ins: every public class implementing IMigratorPlatform in the
    /// assemblies of MigratorConfig.PlatformsDirectory, created by its public parameterless
    /// constructor.
    /// </summary>
    public static class MigratorPlatformsManager
    {
        /// <summary>
        /// The platform whose PlatformID matches, case ignored; null when no plug-in has it.
        /// </summary>
        public static IMigratorPlatform GetPlatformByID(string platformID)
        {
            foreach (IMigratorPlatform platform in GetMigratorPlatforms())
            {
                if (string.Equals(platform.PlatformID, platformID, StringComparison.OrdinalIgnoreCase))
                    return platform;
            }
            return null;
        }

        /// <summary>
        /// A new instance of each platform found. A file that is no assembly, or whose types cannot
        /// be loaded, is logged and skipped; no folder set, or none there, gives no platform.
        /// </summary>
        public static List<IMigratorPlatform> GetMigratorPlatforms()
        {
            List<IMigratorPlatform> platforms = new List<IMigratorPlatform>();
            string directory = MigratorConfig.PlatformsDirectory;
            if (string.IsNullOrEmpty(directory) || !Directory.Exists(directory))
            {
                Logger.Logger.Warning("Platforms directory not found", directory);
                return platforms;
            }

            string[] files = Directory.GetFiles(directory, "*.dll");
            Array.Sort(files, StringComparer.OrdinalIgnoreCase);
            foreach (string file in files)
            {
                try
                {
                    foreach (Type type in Assembly.LoadFrom(file).GetExportedTypes())
                    {
                        if (type.IsClass && !type.IsAbstract && typeof(IMigratorPlatform).IsAssignableFrom(type) &&
                            type.GetConstructor(Type.EmptyTypes) != null)
                        {
                            platforms.Add((IMigratorPlatform)Activator.CreateInstance(type));
                        }
                    }
                }
                catch (Exception e)
                {
                    Logger.Logger.IgnoreError("Unable to load platforms from " + file, e);
                }
            }
            return platforms;
        }
    }
}
