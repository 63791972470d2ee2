/*
 * Resolves assemblies that the runtime fails to bind, and finds assembly files whose names embed a
 * version. The static constructor hooks AppDomain.AssemblyResolve. AssemblyResolver then matches
 * the requested simple name against m_assemblies, and otherwise probes the work, PMM,
 * ZalnotorBinDir and system directories in that order through LoadAssembly. LoadAssembly records
 * each successful load in m_assemblies, so later requests for the same name are answered from the
 * list. The file lookups check their arguments and pass directory searches to FileUtils.GetFiles.
 */
using System;
using System.Collections;
using System.IO;
using System.Reflection;

namespace ixvarel
{
    using ixvarel.Logger;

    public class AssemblyLoader
    {
        /// <summary>
        /// Assemblies loaded through LoadAssembly, in load order. It stays null until the first
        /// successful load creates it, which is why the resolver checks for null before scanning.
        /// </summary>
        static ArrayList m_assemblies;

        /// <summary>
        /// Has no body; calling it triggers the static constructor, so callers can install the
        /// resolve handler before any dependent assembly is requested.
        /// </summary>
        public static void Init()
        {
        }

        static AssemblyLoader()
        {
            AppDomain.CurrentDomain.AssemblyResolve += new ResolveEventHandler(AssemblyResolver);
        }

        /// <summary>
        /// A non-null return satisfies the failed bind; returning null after all probes leaves the
        /// runtime to report its usual load failure.
        /// </summary>
        static Assembly AssemblyResolver(Object sender, ResolveEventArgs args)
        {
            Assembly assembly = null;

            // ask registered assemblies
            String[] parts = args.Name.Split(new Char[] { ',' });
            String name = parts[0];

            if (m_assemblies != null)
            {
                for (int i = 0; i < m_assemblies.Count; i++)
                {
                    // Non-Assembly entries are skipped. A cached assembly matches when its file
                    // name without extension equals the simple name ignoring case, so "foo"
                    // matches an assembly loaded from "C:\bin\Foo.dll".
                    assembly = m_assemblies[i] as Assembly;

                    if (assembly != null)
                    {
                        // Since the part name contains the full information (name, version, public
                        // key, etc) we can't analize it.
                        if (String.Compare(name, Path.GetFileNameWithoutExtension(assembly.Location), true) == 0)
                        {
                            return assembly;
                        }
                    }

                    // Cleared after each non-match so that, when the scan ends without a hit, the
                    // directory probes below still run instead of returning the last entry
                    // examined.
                    assembly = null;
                }
            }
            
            // Case-sensitive check: "Foo" becomes "Foo.dll" while "Foo.dll" is left as is; every
            // directory probe reuses this file name.
            if( String.Compare( Path.GetExtension(name), ".dll") != 0)
            {
                name += ".dll";
            }

            // ask default directory ( setup passes directory )
            if (assembly == null && Config.WorkDirectory != null)
            {
                // Each later probe runs only while assembly is still null, so the first directory
                // holding a loadable file wins and the remaining ones are not touched.
                String fileName = Path.Combine(Config.WorkDirectory, name);
                assembly = LoadAssembly(fileName);
            }

            // ask pmm directory
            if (assembly == null && Config.PMMSafeInstallDir != null)
            {
                String fileName = Path.Combine(Config.PMMInstallDir, name);
                assembly = LoadAssembly(fileName);
            }

            // ask psa directory
            if (assembly == null && Config.ZalnotorBinDir != null)
            {
                String fileName = Path.Combine(Config.ZalnotorBinDir, name);
                assembly = LoadAssembly(fileName);
            }

            // ask system directory
            if (assembly == null)
            {
                String fileName = Path.Combine(Environment.SystemDirectory, name);
                assembly = LoadAssembly(fileName);
                if (null != assembly)
                {
                    Logger.Logger.Info(String.Format("Assembly '{0}' loaded from '{1}'", name, Environment.SystemDirectory));
                }
            }

            if( assembly == null)
            {
                Logger.Logger.Error(String.Format("Could not load assembly '{0}'", name));
            }

            return assembly;
        }

        /// <summary>
        /// Returns null rather than throwing when the file is missing or Assembly.LoadFrom fails,
        /// logging the message at debug level. Each success is appended to m_assemblies without a
        /// duplicate check, so loading one file twice adds two entries.
        /// </summary>
        public static Assembly LoadAssembly(string fileName)
        {
            if (File.Exists(fileName))
            {
                try
                {
                    Assembly assembly = Assembly.LoadFrom(fileName);
                    if (m_assemblies == null)
                    {
                        m_assemblies = new ArrayList();
                    }
                    m_assemblies.Add(assembly);
                    return assembly;
                }
                catch (Exception e)
                {
                    Logger.Logger.Debug("AssemblyLoader::LoadAssembly failed", e.Message);
                }
            }

            return null;
        }

        public static string[] GetAssemblyFilesByVersion(string directory, string filenamePattern, Version version)
        {
            string[] files;

            if (null == directory)
            {
                throw new ArgumentNullException("directory");
            }
            else if (string.Empty == directory)
            {
                throw new ArgumentException("Argument 'directory' contains empty string");
            }

            if (null == filenamePattern)
            {
                throw new ArgumentNullException("filenamePattern");
            }
            else if (string.Empty == filenamePattern)
            {
                throw new ArgumentException("Argument 'filenamePattern' contains empty string");
            }

            if (null == version)
            {
                throw new ArgumentNullException("version");
            }

            // A Version built with fewer than four parts has Revision, and possibly Build, equal
            // to -1, so the matching loops run zero times.
            for (int revision = version.Revision; revision >= 0; revision--)
            {
                Logger.Logger.Debug("AssemblyLoader::GetAssemblyFilesByVersion: ", string.Format(filenamePattern, string.Format("{0}{1}{2}{3}", version.Major, version.Minor, version.Build, revision)));
                files = FileUtils.GetFiles(directory, string.Format(filenamePattern, string.Format("{0}{1}{2}{3}", version.Major, version.Minor, version.Build, revision)));
                if (files.Length > 0)
                {
                    return files;
                }
            }
            for (int build = version.Build; build >= 0; build--)
            {
                Logger.Logger.Debug("AssemblyLoader::GetAssemblyFilesByVersion: ", string.Format(filenamePattern, string.Format("{0}{1}{2}", version.Major, version.Minor, build)));
                files = FileUtils.GetFiles(directory, string.Format(filenamePattern, string.Format("{0}{1}{2}", version.Major, version.Minor, build)));
                if (files.Length > 0)
                {
                    return files;
                }
            }
            for (int minor = version.Minor; minor >= 0; minor--)
            {
                Logger.Logger.Debug("AssemblyLoader::GetAssemblyFilesByVersion: ", string.Format(filenamePattern, string.Format("{0}{1}", version.Major, minor)));
                files = FileUtils.GetFiles(directory, string.Format(filenamePattern, string.Format("{0}{1}", version.Major, minor)));
                if (files.Length > 0)
                {
                    return files;
                }
            }
            for (int major = version.Major; major >= 0; major--)
            {
                Logger.Logger.Debug("AssemblyLoader::GetAssemblyFilesByVersion: ", string.Format(filenamePattern, string.Format("{0}*", major)));
                files = FileUtils.GetFiles(directory, string.Format(filenamePattern, string.Format("{0}*", major)));
                if (files.Length > 0)
                {
                    return files;
                }
            }
            // With an empty fragment a pattern like "lib{0}.dll" becomes "lib.dll"; whatever
            // FileUtils.GetFiles returns is passed through, even when empty.
            return FileUtils.GetFiles(directory, string.Format(filenamePattern, string.Empty));
        }

        public static string[] GetAssemblyFiles(string directory, string filenamePattern)
        {
            if (null == directory)
            {
                throw new ArgumentNullException("directory");
            }
            else if (string.Empty == directory)
            {
                throw new ArgumentException("Argument 'directory' contains empty string");
            }

            if (null == filenamePattern)
            {
                throw new ArgumentNullException("filenamePattern");
            }
            else if (string.Empty == filenamePattern)
            {
                throw new ArgumentException("Argument 'filenamePattern' contains empty string");
            }

            return FileUtils.GetFiles(directory, filenamePattern);
        }
    }
}
