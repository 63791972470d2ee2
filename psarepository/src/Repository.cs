using System;
using System.Collections;
using System.IO;
using System.Security.Principal;
using System.Text.RegularExpressions;
using Legacy.Advapi32;
using Legacy.Kernel;
using psacontentfile;

namespace psarepository
{
    /// <summary>
    /// The migrator's packer: packs the files of a folder, chosen by include and exclude patterns,
    /// into one zip in the repository folder it is connected to.
    /// </summary>
    public class Repository
    {
        private readonly bool m_createStorage;
        private string m_storageDirectory;

        /// <param name="createStorage">ConnectToStd creates a missing repository folder instead of
        /// refusing it.</param>
        public Repository(bool createStorage)
        {
            m_createStorage = createStorage;
        }

        /// <summary>
        /// Connects to a repository kept in a folder of the file system. The folder is written as
        /// the user given, or as the current one when the user is empty.
        /// </summary>
        public void ConnectToStd(string directory, string user, string password)
        {
            if (string.IsNullOrEmpty(directory))
                throw new ArgumentException("Repository directory is empty", "directory");

            using (impersonate(user, password))
            {
                if (!Directory.Exists(directory))
                {
                    if (!m_createStorage)
                        throw new DirectoryNotFoundException("Repository directory " + directory + " does not exist");
                    Directory.CreateDirectory(directory);
                }
            }
            m_storageDirectory = directory;
        }

        /// <summary>
        /// Packs the files under directory into name+extension in the repository, replacing an
        /// archive of that name. Patterns are paths relative to directory, with * and ? and either
        /// separator; a pattern that names a folder takes everything under it. With no includes
        /// every file is taken; an exclude wins over an include. Each folder read is added to
        /// dirList, each folder that cannot be read to badDirList, and packing goes on. Entries are
        /// stored under prefix; compressionLevel is 0 (store) to 9; volumeSize -1 writes one file
        /// (the zipper splits none into volumes). The files are read as the user given, or as the
        /// current one when the user is empty.
        /// </summary>
        public void Pack(string directory, string[] includes, string[] excludes, string prefix, string name, string extension,
            int compressionLevel, long volumeSize, ArrayList dirList, ArrayList badDirList, string user, string password)
        {
            if (m_storageDirectory == null)
                throw new InvalidOperationException("Repository is not connected");
            if (!Directory.Exists(directory))
                throw new DirectoryNotFoundException("Directory " + directory + " does not exist");

            Regex[] included = toRegexes(includes);
            Regex[] excluded = toRegexes(excludes);

            using (impersonate(user, password))
            using (PSAZipper zip = new PSAZipper(m_storageDirectory, name, extension, (CompressionLevel)compressionLevel, (int)Math.Max(volumeSize, 0)))
            {
                packDirectory(zip, directory, "", prefix ?? "", included, excluded, dirList, badDirList);
            }
        }

        private static void packDirectory(PSAZipper zip, string directory, string relative, string prefix,
            Regex[] includes, Regex[] excludes, ArrayList dirList, ArrayList badDirList)
        {
            string[] files, directories;
            try
            {
                files = Directory.GetFiles(directory);
                directories = Directory.GetDirectories(directory);
            }
            catch (Exception e) when (e is UnauthorizedAccessException || e is IOException)
            {
                if (badDirList != null)
                    badDirList.Add(directory);
                return;
            }
            if (dirList != null)
                dirList.Add(directory);

            Array.Sort(files, StringComparer.Ordinal);
            foreach (string file in files)
            {
                string path = relative + Path.GetFileName(file);
                if (isSelected(path, includes, excludes))
                    zip.addFileToZip(prefix.Length == 0 ? path : prefix + "/" + path, file);
            }

            Array.Sort(directories, StringComparer.Ordinal);
            foreach (string subdirectory in directories)
            {
                string path = relative + Path.GetFileName(subdirectory);
                if (!matchesAny(path, excludes))
                    packDirectory(zip, subdirectory, path + "/", prefix, includes, excludes, dirList, badDirList);
            }
        }

        /// <summary>
        /// Whether a file, by its path relative to the packed folder ('/' between folders), is
        /// packed: it matches an include (or there is none) and no exclude.
        /// </summary>
        private static bool isSelected(string path, Regex[] includes, Regex[] excludes)
        {
            return (includes.Length == 0 || matchesAny(path, includes)) && !matchesAny(path, excludes);
        }

        /// <summary>
        /// True when the pattern matches the whole path or one of the folders it lies in.
        /// </summary>
        private static bool matchesAny(string path, Regex[] patterns)
        {
            foreach (Regex pattern in patterns)
            {
                if (pattern.IsMatch(path))
                    return true;
            }
            return false;
        }

        private static Regex[] toRegexes(string[] patterns)
        {
            ArrayList result = new ArrayList();
            if (patterns != null)
            {
                foreach (string pattern in patterns)
                {
                    string cleaned = pattern == null ? "" : pattern.Replace('\\', '/').Trim('/');
                    if (cleaned.Length == 0)
                        continue;
                    string regex = Regex.Escape(cleaned).Replace(@"\*", "[^/]*").Replace(@"\?", "[^/]");
                    result.Add(new Regex("^" + regex + "(/|$)", RegexOptions.IgnoreCase | RegexOptions.CultureInvariant));
                }
            }
            return (Regex[])result.ToArray(typeof(Regex));
        }

        /// <summary>
        /// Runs as the user given (DOMAIN\user, user@domain or user) until disposed; null when the
        /// user is empty.
        /// </summary>
        private static WindowsImpersonationContext impersonate(string user, string password)
        {
            if (string.IsNullOrEmpty(user))
                return null;

            string login = user, domain = ".";
            int index = user.IndexOfAny(new char[] { '\\', '@' });
            if (index >= 0)
            {
                login = user[index] == '\\' ? user.Substring(index + 1) : user.Substring(0, index);
                domain = user[index] == '\\' ? user.Substring(0, index) : user.Substring(index + 1);
            }

            IntPtr token = IntPtr.Zero;
            if (!Security.LogonUser(login, domain, password, LogonType.LOGON32_LOGON_INTERACTIVE, LogonProvider.LOGON32_PROVIDER_DEFAULT, ref token))
                throw new System.ComponentModel.Win32Exception();
            try
            {
                return WindowsIdentity.Impersonate(token);
            }
            finally
            {
                Handle.CloseHandle(token);
            }
        }
    }
}
