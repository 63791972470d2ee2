#region Using directives

using System;
using System.Runtime.InteropServices;
using System.IO;
using System.Text;
using System.ComponentModel;
using System.Collections;

#endregion

namespace ixvarel
{
	/// <summary>
	/// Static helpers for files and folders that call kernel32 directly, so paths longer than the
	/// usual limit and network paths work. Paths are given the \\?\ or \\?\UNC\ prefix before each
	/// call.
	/// </summary>
	public static class FileUtils
    {
        #region API definifntion

        /// <summary>
        /// No progress routine and no cancel are used. Only the copy flags change what happens.
        /// </summary>
        [DllImport("kernel32.dll", EntryPoint = "CopyFileExW", CharSet = CharSet.Unicode, SetLastError = true)]
        static extern bool copyFileEx([MarshalAs(UnmanagedType.LPWStr)] string lpExistingFileName, 
            													[MarshalAs(UnmanagedType.LPWStr)] string lpNewFileName, 
            													IntPtr lpProgressRoutine,
            													IntPtr lpData,
            													ref Boolean pbCancel,
            													COPY_FILE dwCopyFlags);

        [DllImport("kernel32.dll", EntryPoint = "MoveFileExW", CharSet = CharSet.Unicode, SetLastError = true)]
        static extern bool moveFileEx([MarshalAs(UnmanagedType.LPWStr)] string lpExistingFileName, 
            													[MarshalAs(UnmanagedType.LPWStr)] string lpNewFileName, 
            													MOVEFILE dwFlags);

        [DllImport("kernel32.dll", EntryPoint = "CreateDirectoryW", CharSet = CharSet.Unicode, SetLastError = true)]
        static extern bool createDirectory([MarshalAs(UnmanagedType.LPWStr)] string lpNewDirectory,
            													IntPtr lpSecurityAttributes);

        [DllImport("kernel32.dll", EntryPoint = "RemoveDirectoryW", CharSet = CharSet.Unicode, SetLastError = true)]
        static extern bool removeDirectory([MarshalAs(UnmanagedType.LPWStr)] string lpPathName);

        [DllImport("kernel32.dll", EntryPoint = "FindFirstFileW", CharSet = CharSet.Unicode, SetLastError = true)]
        static extern IntPtr findFirstFile([MarshalAs(UnmanagedType.LPWStr)] string lpFileName, 
            													out WIN32_FIND_DATA lpFindFileData);

        [DllImport("kernel32.dll", EntryPoint = "FindNextFileW", CharSet = CharSet.Unicode, SetLastError = true)]
        static extern bool findNextFile(IntPtr hFindFile, out WIN32_FIND_DATA lpFindFileData);

        /// <summary>
        /// The find handle from FindFirstFileW must be closed here on every path that got a valid
        /// handle.
        /// </summary>
        [DllImport("kernel32.dll", EntryPoint = "FindClose", CharSet = System.Runtime.InteropServices.CharSet.Auto, SetLastError = true)]
        static extern bool findClose(IntPtr hFindFile);

        [DllImport("kernel32.dll", EntryPoint = "DeleteFileW", CharSet = CharSet.Unicode, SetLastError = true)]
        static extern bool deleteFile([MarshalAs(UnmanagedType.LPWStr)] string lpFileName);

        [DllImport("kernel32.dll", EntryPoint = "SetFileAttributesW", CharSet = CharSet.Unicode, SetLastError = true)]
        static extern bool setFileAttributes([MarshalAs(UnmanagedType.LPWStr)] string lpFileName, 
			                                FileAttributes dwFileAttributes);

        [DllImport("kernel32.dll", EntryPoint = "GetLongPathNameW", CharSet = CharSet.Unicode, SetLastError = true)]
        static extern int getLongPathName([MarshalAs(UnmanagedType.LPWStr)] string lpszShortPath,
			                             StringBuilder lpszLongPath,
			                             int cchBuffer);

        [DllImport("kernel32.dll", EntryPoint = "CreateFileW", CharSet = CharSet.Unicode, SetLastError = true)]
        static extern IntPtr createFile([MarshalAs(UnmanagedType.LPWStr)] string lpFileName,
            								ACCESS dwDesiredAccess,
            								FILE_SHARE dwShareMode,
            								IntPtr lpSecurityAttributes,
            								CREATION_DISPOSITION dwCreationDisposition,
            								FILE_ATTRIBUT dwFlagsAndAttributes,
            								IntPtr hTemplateFile);

        /// <summary>
        /// Used only with byte buffers, so the CharSet setting has no effect on the data sent.
        /// </summary>
        [DllImport("kernel32.dll", EntryPoint = "DeviceIoControl", CharSet = CharSet.Ansi, SetLastError = true)]
        static extern bool deviceIoControl(
            IntPtr hDevice,
            uint dwIoControlCode,
            IntPtr lpInBuffer,
            uint nInBufferSize,
            IntPtr lpOutBuffer,
            uint nOutBufferSize,
            out uint lpBytesReturned,
            IntPtr lpOverlapped);

        [DllImport("kernel32.dll", EntryPoint = "GetFileAttributesW", CharSet = CharSet.Unicode, SetLastError = true)]
        static extern FILE_ATTRIBUT getFileAttributes([MarshalAs(UnmanagedType.LPWStr)] string lpFileName);

        /// <summary>
        /// Called only to release the handle. The return value is never read.
        /// </summary>
        [DllImport("kernel32.dll", EntryPoint = "CloseHandle", CharSet = CharSet.Unicode, SetLastError = true)]
        static extern FILE_ATTRIBUT closeHandle(IntPtr hObject);

        #endregion

        #region Constants

        /// <summary>
        /// The \\?\ prefix makes the Win32 call skip path parsing and the length limit. A path with
        /// this prefix must be absolute and use backslashes only.
        /// </summary>
        const string m_extendLimitPrefix = @"\\?\";
        /// <summary>
        /// Network paths take this form. \\server\share becomes \\?\UNC\server\share.
        /// </summary>
        const string m_extendUNCLimitPrefix = @"\\?\UNC\";
        /// <summary>
        /// FindFirstFileW and CreateFileW return this value, as a pointer, when they fail.
        /// </summary>
        const long INVALID_HANDLE_VALUE = -1;
        /// <summary>
        /// GetFileAttributesW returns 0xFFFFFFFF on failure. Once cast to int, that is -1.
        /// </summary>
        const long INVALID_FILE_ATTRIBUTES = -1;
        const long ERROR_FILE_NOT_FOUND = 2;
        const long ERROR_PATH_NOT_FOUND = 3;
        const long ERROR_ACCESS_DENIED = 5;
        /// <summary>
        /// The reparse tag for junctions and volume mount points. It is put in the request that
        /// deletes the reparse point.
        /// </summary>
        const UInt32 IO_REPARSE_TAG_MOUNT_POINT = 0xA0000003;

        #endregion

        #region Supplement definition

        /// <summary>
        /// Must match the native find data layout field for field. The two fixed string sizes are
        /// the native buffer lengths: 260 for the name and 14 for the short name.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Auto)]
		private struct WIN32_FIND_DATA
		{
			public FileAttributes dwFileAttributes;
			public System.Runtime.InteropServices.FILETIME ftCreationTime;
			public System.Runtime.InteropServices.FILETIME ftLastAccessTime;
			public System.Runtime.InteropServices.FILETIME ftLastWriteTime;
			public uint nFileSizeHigh; 
			public uint nFileSizeLow;  
			public uint dwReserved0;   
			public uint dwReserved1;   
			[MarshalAs(UnmanagedType.ByValTStr, SizeConst=260)]
			public string cFileName;
			[MarshalAs(UnmanagedType.ByValTStr, SizeConst=14)]
			public string  cAlternateFileName;
		}

        [Flags]
        private enum ACCESS : uint
        {
            GENERIC_READ = 0x80000000,
            GENERIC_WRITE = 0x40000000,
            GENERIC_EXECUTE = 0x20000000,
            GENERIC_ALL = 0x10000000,
        }

        [Flags]
        enum COPY_FILE
        {
            NONE = 0,
            FAIL_IF_EXISTS = 1,
            RESTARTABLE = 2,
            OPEN_SOURCE_FOR_WRITE = 4,
            ALLOW_DECRYPTED_DESTINATION = 8
        }

        private enum CREATION_DISPOSITION : uint
        {
            CREATE_NEW = 1,
            CREATE_ALWAYS = 2,
            OPEN_EXISTING = 3,
            OPEN_ALWAYS = 4,
            TRUNCATE_EXISTING = 5
        }

        [Flags]
        private enum FILE_ATTRIBUT : uint
        {
            READONLY = 0x00000001,
            HIDDEN = 0x00000002,
            SYSTEM = 0x00000004,
            DIRECTORY = 0x00000010,
            ARCHIVE = 0x00000020,
            DEVICE = 0x00000040,
            NORMAL = 0x00000080,
            TEMPORARY = 0x00000100,
            SPARSE_FILE = 0x00000200,
            REPARSE_POINT = 0x00000400,
            COMPRESSED = 0x00000800,
            OFFLINE = 0x00001000,
            NOT_CONTENT_INDEXED = 0x00002000,
            ENCRYPTED = 0x00004000,

            WRITE_THROUGH = 0x80000000,
            OVERLAPPED = 0x40000000,
            NO_BUFFERING = 0x20000000,
            RANDOM_ACCESS = 0x10000000,
            SEQUENTIAL_SCAN = 0x08000000,
            DELETE_ON_CLOSE = 0x04000000,
            BACKUP_SEMANTICS = 0x02000000,
            POSIX_SEMANTICS = 0x01000000,
            OPEN_REPARSE_POINT = 0x00200000,
            OPEN_NO_RECALL = 0x00100000,
            FIRST_PIPE_INSTANCE = 0x00080000
        }

        [Flags]
        private enum FILE_SHARE : uint
        {
            READ = 0x00000001,
            WRITE = 0x00000002,
            DELETE = 0x00000004
        }

        /// <summary>
        /// Header layout of a mount-point reparse buffer.
        /// </summary>
        private struct IO_REPARSE_DATA_BUFFER
        {
            public uint reparseTag;
            public short reparseDataLength;
            public short reserved;          
            public short substituteNameOffset;
            public short substituteNameLength;
            public short printNameOffset;
            public short printNameLength;
            public IntPtr GenericReparseBuffer;
        }

        [Flags]
        enum MOVEFILE
        {
            NONE = 0,
            REPLACE_EXISTING = 1,
            COPY_ALLOWED = 2,
            DELAY_UNTIL_REBOOT = 4,
            WRITE_THROUGH = 8,
            CREATE_HARDLINK = 16,
            FAIL_IF_NOT_TRACKABLE = 32
        };

        /// <summary>
        /// The input for the reparse-point delete request. Only the tag is filled in, the data
        /// length stays zero, and the GUID is left empty for a Microsoft tag.
        /// </summary>
        private struct REPARSE_GUID_DATA_BUFFER
        {
            public uint ReparseTag;
            public ushort ReparseDataLength;
            public ushort Reserved;
            public Guid ReparseGuid;
        }
        #endregion

        #region Static helper methods

        /// <summary>
        /// Throws only if the thread's last Win32 error is not zero. Call it right after the
        /// failing API call, before any other call can change that error. The parameterless
        /// Win32Exception reads the same last error.
        /// </summary>
        static void checkWin32Error()
        {
            int hr = Marshal.GetLastWin32Error();
            if (hr != 0)
                throw new Win32Exception();
        }

        /// <summary>
        /// Both zero and INVALID_HANDLE_VALUE count as failure, so a handle that passes here can be
        /// given to FindClose.
        /// </summary>
        static bool isValdFindFileHandle(IntPtr findFile)
        {
            return findFile != IntPtr.Zero && (long)findFile != INVALID_HANDLE_VALUE;
        }

        #endregion

        #region File operations

        /// <summary>
        /// Returns true only for an existing entry that is not a directory. For a folder path it
        /// returns false.
        /// </summary>
        public static bool IsFileExists(string fileName)
        {
            if (fileName == null) throw new ArgumentNullException("fileName");
            if (fileName == String.Empty) throw new ArgumentException("fileName");

            WIN32_FIND_DATA findFileData;

            IntPtr findFileHandle = findFirstFile(convertToUnlimitPath(normalizeSeparator(fileName)), out findFileData);

            // A missing file or a missing parent folder means "does not exist". Any other error,
            // such as access denied, is thrown instead of being reported as false.
            if (!isValdFindFileHandle(findFileHandle))
            {
                int hr = Marshal.GetLastWin32Error();
                if (hr != ERROR_PATH_NOT_FOUND && hr != ERROR_FILE_NOT_FOUND)
                    throw new Win32Exception(hr);

                return false;
            }

            findClose(findFileHandle);

            // FindFirstFileW also matches folders, so the directory bit is tested to exclude them.
            return (findFileData.dwFileAttributes & FileAttributes.Directory) != FileAttributes.Directory;
        }

        /// <summary>
        /// Copies exists file.
        /// </summary>
        /// <param name="source">Source file.</param>
        /// <param name="destination">Destination file.</param>
        /// <exception cref="ArgumentNullException">Arguments is null.</exception>
        /// <exception cref="ArgumentException">Arguments is invalid.</exception>
        /// <exception cref="FileNotFoundException">Source file is not exists.</exception>
        public static void CopyFile(string source, string destination)
        {
            CopyFile(source, destination, false);
        }

        /// <summary>
        /// Copies exists file.
        /// </summary>
        /// <param name="source">Source file.</param>
        /// <param name="destination">Destination file.</param>
        /// <param name="overwrite">if its value is true, overwritting destination file.</param>
        /// <exception cref="ArgumentNullException">Arguments is null.</exception>
        /// <exception cref="ArgumentException">Arguments is invalid.</exception>
        /// <exception cref="FileNotFoundException">Source file is not exists.</exception>
        public static void CopyFile(string source, string destination, bool overwrite)
        {
            if (source == null) throw new ArgumentNullException("source");
            if (source == String.Empty) throw new ArgumentException("source");
            if (destination == null) throw new ArgumentNullException("destination");
            if (destination == String.Empty) throw new ArgumentException("destination");

            // This existence check runs first, so a missing source gives FileNotFoundException and
            // not a Win32 error.
            if (!IsFileExists(source)) throw new FileNotFoundException(source);

            string sourceFile = convertToUnlimitPath(normalizeSeparator(source));
            string destinationFile = convertToUnlimitPath(normalizeSeparator(destination));

            bool pbCancel = false;
            bool result = copyFileEx(sourceFile,
            								destinationFile,
			                                IntPtr.Zero,
			                                IntPtr.Zero,
			                                ref pbCancel,
			                                overwrite ? COPY_FILE.NONE : COPY_FILE.FAIL_IF_EXISTS);
            if (!result) checkWin32Error();
        }

        /// <summary>
        /// Moves exists file.
        /// </summary>
        /// <param name="source">Source file.</param>
        /// <param name="destination">Destination file.</param>
        /// <exception cref="ArgumentNullException">Argument is null.</exception>
        /// <exception cref="ArgumentException">Argument is invalid.</exception>
        /// <exception cref="FileNotFoundException">Source file is not exists.</exception>
        public static void MoveFile(string source, string destination)
        {
            MoveFile(source, destination, false);
        }

        /// <summary>
        /// Moves exists file.
        /// </summary>
        /// <param name="source">Source file.</param>
        /// <param name="destination">Destination file.</param>
        /// <param name="overwrite">if its value is true, overwritting destination file.</param>
        /// <exception cref="ArgumentNullException">Argument is null.</exception>
        /// <exception cref="ArgumentException">Argument is invalid.</exception>
        /// <exception cref="FileNotFoundException">Source file is not exists.</exception>
        public static void MoveFile(string source, string destination, bool overwrite)
        {
            if (source == null) throw new ArgumentNullException("source");
            if (source == String.Empty) throw new ArgumentException("source");
            if (destination == null) throw new ArgumentNullException("destination");
            if (destination == String.Empty) throw new ArgumentException("destination");

            if (!IsFileExists(source)) throw new FileNotFoundException(source);

            // Same as normalizeSeparator. Forward slashes must become backslashes before
            // prefixing, because \\?\ paths are not normalized.
            string sourceFile = convertToUnlimitPath(source.Replace(Path.AltDirectorySeparatorChar, 
											                        Path.DirectorySeparatorChar));
            string destinationFile = convertToUnlimitPath(destination.Replace(Path.AltDirectorySeparatorChar,
											                                    Path.DirectorySeparatorChar));

			bool result = moveFileEx(sourceFile, 
										destinationFile, 
										overwrite ? MOVEFILE.REPLACE_EXISTING : MOVEFILE.NONE);
			// A failed move, for example across volumes, falls back to a copy with the same
			// overwrite rule, after which the source is deleted. The original arguments are passed
			// on, and CopyFile normalizes and prefixes them again.
			if (!result)
			{
				CopyFile(source, destination, overwrite);
				DeleteFile(sourceFile);
			}
        }

        /// <summary>
        /// Deletes exists file.
        /// </summary>
        /// <param name="fileName">File name for deleting.</param>
        /// <exception cref="ArgumentNullException">Argument is null.</exception>
        /// <exception cref="ArgumentException">Argument is invalid.</exception>
        public static void DeleteFile(string fileName)
        {
            if (fileName == null) throw new ArgumentNullException("fileName");
            if (fileName == String.Empty) throw new ArgumentException("fileName");

            fileName = normalizeSeparator(fileName);

            // The path is normalized here but not given the long-path prefix.
            bool ret = deleteFile(fileName);
            if (!ret)
            {
                int hr = Marshal.GetLastWin32Error();
                // Only access denied is retried: the read-only bit is cleared and the delete runs
                // again. Every other error is thrown at once.
                if (hr == ERROR_ACCESS_DENIED)
                {
                    int dwAttributes = (int)getFileAttributes(fileName);
                    if (dwAttributes == INVALID_FILE_ATTRIBUTES)
                        checkWin32Error();

                    // Keeps every other attribute and clears only ReadOnly. For example, 0x21
                    // (ReadOnly|Archive) becomes 0x20.
                    ret = setFileAttributes(fileName,
								            (FileAttributes)(dwAttributes & ~((int)FileAttributes.ReadOnly)));
                    if (!ret) checkWin32Error();

                    ret = deleteFile(fileName);
                    if (!ret) checkWin32Error();
                }
                else
                    throw new Win32Exception(hr);
            }
        }
        #endregion

        #region File/Directory operations

        /// <summary>
        /// Gets a listing of files and directories at the specified path.
        /// </summary>
        /// <param name="path">The path to retrieve files and directories for.</param>
        /// <returns>A listing of files and directories at the specified path.</returns>
        /// <exception cref="ArgumentNullException">Argument is null.</exception>
        /// <exception cref="ArgumentException">Argument is invalid.</exception>
        /// <exception cref="DirectoryNotFoundException">Path is not exists.</exception>
        public static string[] GetFiles(string path)
        {
            return GetFiles(path, null);
        }

        /// <summary>
        /// Gets a listing of files and directories at the specified path.
        /// </summary>
        /// <param name="path">The path to retrieve files and directories for.</param>
        /// <param name="searchPattern">File mask.</param>
        /// <returns>A listing of files and directories at the specified path.</returns>
        /// <exception cref="ArgumentNullException">Argument is null.</exception>
        /// <exception cref="ArgumentException">Argument is invalid.</exception>
        /// <exception cref="DirectoryNotFoundException">Path is not exists.</exception>
        public static string[] GetFiles(string path, string searchPattern)
        {
            if (path == null) throw new ArgumentNullException("path");
            if (path == String.Empty) throw new ArgumentException("path");
            // The existence check comes first, so a missing folder gives
            // DirectoryNotFoundException and not an empty array.
            if (!IsDirectoryExists(path)) throw new DirectoryNotFoundException(path);

            // FindFirstFileW treats "*." differently from Explorer. Files without an extension are
            // filtered in managed code instead.
            if (searchPattern == "*.")
                return getFilesWithoutExtension(path);

            ArrayList list = new ArrayList();

            // A null or empty pattern means every entry. Only the search string gets the long-path
            // prefix.
            string findName = Path.Combine(convertToUnlimitPath(normalizeSeparator(path)),
                                            searchPattern == null || searchPattern == String.Empty ? "*" : searchPattern);
            WIN32_FIND_DATA findFileData;

            IntPtr findHandle = findFirstFile(findName, out findFileData);
            // An invalid handle, such as no match for the pattern, gives an empty array and no
            // exception.
            if (isValdFindFileHandle(findHandle))
            {
                try
                {
                    do
                    {
                        // Skips the dot entries and every subfolder, so only files are returned.
                        if (findFileData.cFileName != String.Empty &&
                            findFileData.cFileName != "." &&
                            findFileData.cFileName != ".." &&
                            (findFileData.dwFileAttributes & FileAttributes.Directory) != FileAttributes.Directory)
                            list.Add(Path.Combine(path, findFileData.cFileName));

                    }
                    while (findNextFile(findHandle, out findFileData));
                }
                finally
                {
                    findClose(findHandle);
                }
            }

            return (string[])list.ToArray(typeof(string));
        }

        /// <summary>
        /// Returns a value indicating whether the specified path refers to an existing
        /// directory on disk.
        /// </summary>
        /// <param name="directoryName">The path to test.</param>
        /// <returns>true if directoryName refers to an existing directory; otherwise, false.</returns>
        /// <exception cref="ArgumentNullException">Argument is null.</exception>
        /// <exception cref="ArgumentException">Argument is invalid.</exception>
        public static bool IsDirectoryExists(string directoryName)
        {
            // Null or empty input is rejected inside normalizeSeparator.
            directoryName = normalizeSeparator(directoryName);

            WIN32_FIND_DATA findFileData;

            // Searches for the contents of the folder and not the folder itself, so a drive root
            // such as C:\ also works. Even an empty folder returns "." and "..", so a valid handle
            // means the folder exists.
            string findDirectory = directoryName[directoryName.Length - 1] == '\\' ? directoryName + "*" : directoryName + @"\*";
            IntPtr findFileHandle = findFirstFile(convertToUnlimitPath(findDirectory), out findFileData);

            if (!isValdFindFileHandle(findFileHandle))
            {
                int hr = Marshal.GetLastWin32Error();
                // Only a missing path counts as absence. Other errors are thrown.
                if (hr != ERROR_PATH_NOT_FOUND)
                    throw new Win32Exception(hr);

                return false;
            }

            findClose(findFileHandle);

            return true;
        }

        /// <summary>
        /// Moves exists directory.
        /// </summary>
        /// <param name="source">Source directory.</param>
        /// <param name="destination">Destination directory.</param>
        /// <exception cref="ArgumentNullException">Argument is null.</exception>
        /// <exception cref="ArgumentException">Argument is invalid.</exception>
        /// <exception cref="DirectoryNotFoundException">Source directory is not exists.</exception>
        public static void MoveDirectory(string source, string destination)
        {
            MoveDirectory(source, destination, false);
        }

        /// <summary>
        /// Moves exists directory.
        /// </summary>
        /// <param name="source">Source directory.</param>
        /// <param name="destination">Destination directory.</param>
        /// <param name="overwrite">if its value is true, overwritting destination directory.</param>
        /// <exception cref="ArgumentNullException">Argument is null.</exception>
        /// <exception cref="ArgumentException">Argument is invalid.</exception>
        /// <exception cref="DirectoryNotFoundException">Source directory is not exists.</exception>
		public static void MoveDirectory(string source, string destination, bool overwrite)
		{
            if (source == null) throw new ArgumentNullException("source");
            if (source == String.Empty) throw new ArgumentException("source");
            if (destination == null) throw new ArgumentNullException("destination");
            if (destination == String.Empty) throw new ArgumentException("destination");

            if (!IsDirectoryExists(source)) throw new DirectoryNotFoundException(source);

            string sourceDir = convertToUnlimitPath(normalizeSeparator(source));
            string destinationDir = convertToUnlimitPath(normalizeSeparator(destination));

            // A plain rename is tried first. MoveFileExW cannot move a folder to another volume.
            bool result = moveFileEx(sourceDir,
										destinationDir,
		                                overwrite ? MOVEFILE.REPLACE_EXISTING : MOVEFILE.NONE);
            // Fallback: the tree is rebuilt at the destination, with each file moved and each
            // subfolder handled recursively. The emptied source folder is removed afterwards.
            if (!result)
            {
                // The destination already has the long-path prefix. IsDirectoryExists and
                // CreateDirectory keep a prefixed path as it is.
                if (!IsDirectoryExists(destinationDir))
                    CreateDirectory(destinationDir);

                string[] files = GetFiles(sourceDir);
                foreach (string file in files)
                    MoveFile(file, Path.Combine(destinationDir, Path.GetFileName(file)));

                string[] dirs = GetDirectories(sourceDir);
                foreach (string dir in dirs)
                    MoveDirectory(dir, Path.Combine(destinationDir, Path.GetFileName(dir)));

                RemoveDirectory(sourceDir);
            }
		}

		/// <summary>
		/// Creates a directory in the specified path.
		/// </summary>
		/// <param name="directoryName">The path to create.</param>
        /// <exception cref="ArgumentNullException">Argument is null.</exception>
        /// <exception cref="ArgumentException">Argument is invalid.</exception>
        public static void CreateDirectory(string directoryName)
		{
            CreateDirectory(directoryName, false);
		}

		/// <summary>
		/// Creates a directory in the specified path.
		/// </summary>
		/// <param name="directoryName">The path to create.</param>
		/// <param name="overwrite">if its value is true, overwritting directory.</param>
        /// <exception cref="ArgumentNullException">Argument is null.</exception>
        /// <exception cref="ArgumentException">Argument is invalid.</exception>
        public static void CreateDirectory(string directoryName, bool overwrite)
		{
            if (directoryName == null) throw new ArgumentNullException("directoryName");
            if (directoryName == String.Empty) throw new ArgumentException("directoryName");

            // The prefix is added before the existence check, so the check and the removal both
            // see the same long-path form.
            string dir = convertToUnlimitPath(normalizeSeparator(directoryName));

            if (IsDirectoryExists(dir))
            {
                // Without overwrite, an existing folder is kept as it is, contents included.
                if (!overwrite)
                    return;

                // With overwrite, the existing tree is deleted completely before the empty folder
                // is created again.
                RemoveDirectory(dir, true);
            }

            createDirectory(dir);
		}

		/// <summary>
		/// Removes the specified directory.
		/// </summary>
		/// <param name="directoryName">The path to remove.</param>
        /// <exception cref="ArgumentNullException">Argument is null.</exception>
        /// <exception cref="ArgumentException">Argument is invalid.</exception>
        public static void RemoveDirectory(string directoryName)
		{
            RemoveDirectory(directoryName, false);
		}

		/// <summary>
		/// Removes the specified directory.
		/// </summary>
		/// <param name="directoryName">The path to remove.</param>
		/// <param name="recursive">if its value is true, remove the subdirectories and files.</param>
        /// <exception cref="ArgumentNullException">Argument is null.</exception>
        /// <exception cref="ArgumentException">Argument is invalid.</exception>
        public static void RemoveDirectory(string directoryName, bool recursive)
		{
            if (directoryName == null) throw new ArgumentNullException("directoryName");
            if (directoryName == String.Empty) throw new ArgumentException("directoryName");

            directoryName = convertToUnlimitPath(normalizeSeparator(directoryName));

            // This is checked before recursion. A junction must not be descended into, or the
            // files of its target would be deleted.
            bool isReparseDir = IsReparseDir(directoryName);
            if (recursive && !isReparseDir)
            {
                WIN32_FIND_DATA findFileData;
                string findDirectory = directoryName[directoryName.Length - 1] == '\\'
                                            ? directoryName + "*" : directoryName + @"\*";

                // If enumeration fails, the method returns without removing the folder and without
                // reporting an error.
                IntPtr findHandle = findFirstFile(findDirectory, out findFileData);
                if (isValdFindFileHandle(findHandle))
                {
                    try
                    {
                        do
                        {
                            if (findFileData.cFileName != "." && findFileData.cFileName != "..")
                            {
                                // Subfolders are emptied recursively first, because
                                // RemoveDirectoryW removes only empty folders.
                                if ((findFileData.dwFileAttributes & FileAttributes.Directory) == FileAttributes.Directory)
                                    RemoveDirectory(Path.Combine(directoryName, findFileData.cFileName), recursive);
                                else
                                    DeleteFile(Path.Combine(directoryName, findFileData.cFileName));
                            }
                        }
                        while (findNextFile(findHandle, out findFileData));
                    }
                    finally
                    {
                        findClose(findHandle);
                    }
                }
                else
                    return;
            }

            // The reparse data is removed first, so the junction becomes an ordinary empty folder
            // that RemoveDirectoryW can delete.
            if (isReparseDir)
                RemoveReparsePoint(directoryName);

            bool ret = removeDirectory(directoryName);
			if (!ret)
			{
                int hr = Marshal.GetLastWin32Error();
				// As in DeleteFile, access denied leads to clearing ReadOnly and trying once more.
				// Any other error is thrown.
				if (hr == ERROR_ACCESS_DENIED)
				{
                    int dwAttributes = (int)getFileAttributes(directoryName);
                    if (dwAttributes == INVALID_FILE_ATTRIBUTES)
                        checkWin32Error();

                    ret = setFileAttributes(directoryName,
											        (FileAttributes)(dwAttributes & ~((int)FileAttributes.ReadOnly)));
                    if (!ret) checkWin32Error();

                    ret = removeDirectory(directoryName);
                    if (!ret) checkWin32Error();
                }
                else
                    throw new Win32Exception(hr);
			}
		}

		/// <summary>
		/// Gets the directories in the specified path.
		/// </summary>
		/// <param name="path">The path to return directories for.</param>
		/// <returns>The directories in the specified path.</returns>
        /// <exception cref="ArgumentNullException">Argument is null.</exception>
        /// <exception cref="ArgumentException">Argument is invalid.</exception>
        /// <exception cref="DirectoryNotFoundException">Path is not exists.</exception>
        public static string[] GetDirectories(string path)
		{
			return GetDirectories(path, null);
		}

		/// <summary>
		/// Gets the directories in the specified path.
		/// </summary>
		/// <param name="path">The path to return directories for.</param>
		/// <param name="searchPattern">The search string to match against the
		/// directories in the specified path.</param>
		/// <returns>The directories in the specified path.</returns>
        /// <exception cref="ArgumentNullException">Argument is null.</exception>
        /// <exception cref="ArgumentException">Argument is invalid.</exception>
        /// <exception cref="DirectoryNotFoundException">Path is not exists.</exception>
        public static string[] GetDirectories(string path, string searchPattern)
		{
            if (path == null) throw new ArgumentNullException("path");
            if (path == String.Empty) throw new ArgumentException("path");

            if (!IsDirectoryExists(path)) throw new DirectoryNotFoundException(path);

            // "*." is answered with the full folder list, because folders are not filtered by
            // extension.
            if (searchPattern == "*.")
                return GetDirectories(path);

            ArrayList list = new ArrayList();

            string findName = Path.Combine(convertToUnlimitPath(normalizeSeparator(path)),
                                            searchPattern == null || searchPattern == String.Empty ? "*" : searchPattern);
            WIN32_FIND_DATA findFileData;

            IntPtr findHandle = findFirstFile(findName, out findFileData);
            if (isValdFindFileHandle(findHandle))
            {
                try
                {
                    do
                    {
                        // Only entries with the directory bit set are kept. Junctions also have
                        // this bit, so they are listed too.
                        if (findFileData.cFileName != "." &&
                            findFileData.cFileName != ".." &&
                            (findFileData.dwFileAttributes & FileAttributes.Directory) == FileAttributes.Directory)
                            list.Add(Path.Combine(path, findFileData.cFileName));

                    }
                    while (findNextFile(findHandle, out findFileData));
                }
                finally
                {
                    findClose(findHandle);
                }
            }

            return (string[])list.ToArray(typeof(string));
		}


		/// <summary>
		/// Returns a relative path from the specified absolute path.
		/// The original path from which to compute the relative path.
		/// </summary>
		/// <param name="original">The original absolute path.</param>
		/// <param name="path">The absolute path from which to find
		/// the relative path.</param>
		/// <returns>The relative path.</returns>
		/// <remarks>IMPORTANT: Both paths must be absolute paths.</remarks>
		public static string ReletivePath(string original, string path)
		{
			// trim any ending directory delimiters from both the path and
			// our original comparison path so that we can compare them.
			original = original.TrimEnd(new char[] {Path.DirectorySeparatorChar,
													   Path.AltDirectorySeparatorChar});
			// Trailing separators are trimmed first, so "C:\a\" and "C:\a" split into the same
			// segments.
			path = path.TrimEnd(new char[] {Path.DirectorySeparatorChar,
											  Path.AltDirectorySeparatorChar});

			// parse each into segments split by the directory
			// delimiters
			string[] parts1 = original.Split(new char[] {Path.DirectorySeparatorChar, 
															Path.AltDirectorySeparatorChar});
			string[] parts2 = path.Split(new char[] {Path.DirectorySeparatorChar, 
														Path.AltDirectorySeparatorChar});

			// start at the root portion and search until they stop matching
			int i = 0;
			// When the loop ends, i is the number of leading segments both paths share.
			for(; i < parts1.Length && i < parts2.Length; i++)
			{
				if ( string.Compare(parts1[i], parts2[i], true) != 0)
					break;
			}

			// replace everything up to that part with ..'s
			if ( i == 0 )
				return path;
			else
			{
				StringBuilder sb = new StringBuilder();
				// One ".." for each segment of original that lies past the common part.
				for(int j = i; j < parts1.Length; j++)
				{
					if ( sb.Length != 0 )
						sb.Append(Path.DirectorySeparatorChar);
					sb.Append("..");
				}

				// Then the remaining segments of path. Equal paths give an empty string.
				for(int j = i; j < parts2.Length; j++)
				{
					if ( sb.Length != 0 )
						sb.Append(Path.DirectorySeparatorChar);
					sb.Append(parts2[j]);
				}

				return sb.ToString();
			}
		}

		/// <summary>
		/// Copys exists directory to destination recursive.
		/// </summary>
        /// <param name="source">Source directory.</param>
		/// <param name="destination">Destination directory.</param>
        /// <exception cref="ArgumentNullException">Argument is null.</exception>
        /// <exception cref="ArgumentException">Argument is invalid.</exception>
        /// <exception cref="DirectoryNotFoundException">Path is not exists.</exception>
        public static void CopyDirectory(string source, string destination)
		{
			CopyDirectory(source, destination, false);
		}

		/// <summary>
		/// Copys exists directory to destination recursive.
		/// </summary>
		/// <param name="source">Source directory.</param>
		/// <param name="destination">Destination directory.</param>
		/// <param name="overwrite">if its value is true, overwritting destination file.</param>
        /// <exception cref="ArgumentNullException">Argument is null.</exception>
        /// <exception cref="ArgumentException">Argument is invalid.</exception>
        /// <exception cref="DirectoryNotFoundException">Path is not exists.</exception>
        public static void CopyDirectory(string source, string destination, bool overwrite)
		{
            if (source == null) throw new ArgumentNullException("source");
            if (source == String.Empty) throw new ArgumentException("source");
            if (destination == null) throw new ArgumentNullException("destination");
            if (destination == String.Empty) throw new ArgumentException("destination");
            if (!IsDirectoryExists(source)) throw new DirectoryNotFoundException(source);

            // CreateDirectory is called without overwrite, so an existing destination is kept and
            // merged into. The overwrite flag affects files only.
            CreateDirectory(destination);

            // Files are copied before subfolders, and each subfolder is copied recursively in the
            // same way.
            string[] files = GetFiles(source);
            foreach (string file in files)
                CopyFile(file, Path.Combine(destination, Path.GetFileName(file)), overwrite);

            string[] dirs = GetDirectories(source);
            foreach (string dir in dirs)
                CopyDirectory(dir, Path.Combine(destination, Path.GetFileName(dir)), overwrite);
		}

		/// <summary>
		/// Copys all of the file in source directory into destination directory.
		/// </summary>
		/// <param name="source">Source directory name.</param>
		/// <param name="destination">Destination directory name.</param>
        /// <exception cref="ArgumentNullException">Argument is null.</exception>
        /// <exception cref="ArgumentException">Argument is invalid.</exception>
        /// <exception cref="DirectoryNotFoundException">Path is not exists.</exception>
        public static void CopyDirectoryFiles(string source, string destination)
		{
			CopyDirectoryFiles(source, destination, false);
		}

		/// <summary>
		/// Copys all of the file in source directory into destination directory.
		/// </summary>
		/// <param name="source">Source directory name.</param>
		/// <param name="destination">Destination directory name.</param>
		/// <param name="overwrite">if its value is true, overwritting destination file.</param>
        /// <exception cref="ArgumentNullException">Argument is null.</exception>
        /// <exception cref="ArgumentException">Argument is invalid.</exception>
        /// <exception cref="DirectoryNotFoundException">Path is not exists.</exception>
        public static void CopyDirectoryFiles(string source, string destination, bool overwrite)
		{
            if (source == null) throw new ArgumentNullException("source");
            if (source == String.Empty) throw new ArgumentException("source");
            if (destination == null) throw new ArgumentNullException("destination");
            if (destination == String.Empty) throw new ArgumentException("destination");
            if (!IsDirectoryExists(source)) throw new DirectoryNotFoundException(source);

            // Top-level files only. Subfolders are ignored, and the destination folder must
            // already exist.
            string[] files = GetFiles(source);
            foreach (string file in files)
                CopyFile(file, Path.Combine(destination, Path.GetFileName(file)), overwrite);
		}

		/// <summary>
		/// Tests conditions which described directoryName by reparse point type.
		/// </summary>
        /// <param name="directory">Directory name.</param>
		/// <returns>If directory is created by reparse point, return true.
		/// Else return false.</returns>
        /// <exception cref="ArgumentNullException">Argument is null.</exception>
        /// <exception cref="ArgumentException">Argument is invalid.</exception>
        public static bool IsReparseDir(string directory)
		{
            if (directory == null) throw new ArgumentNullException("reparseDirName");
            if (directory == String.Empty) throw new ArgumentException("reparseDirName");

            directory = convertToUnlimitPath(normalizeSeparator(directory));

            // If the call fails, the result is 0xFFFFFFFF, which has the reparse bit set. That
            // case then also returns true.
            FILE_ATTRIBUT fileAttr = getFileAttributes(directory);
            return (fileAttr & FILE_ATTRIBUT.REPARSE_POINT) != 0;
		}

		/// <summary>
		/// Remove an existing reparse point.
		/// </summary>
        /// <param name="path">Reparse directory name.</param>
        public static void RemoveReparsePoint(string path)
		{
            // BACKUP_SEMANTICS is needed to open a folder at all. OPEN_REPARSE_POINT opens the
            // junction itself, not its target.
            IntPtr hHandle = createFile(path,
                                        ACCESS.GENERIC_WRITE,
                                        FILE_SHARE.WRITE,
                                        IntPtr.Zero,
                                        CREATION_DISPOSITION.OPEN_EXISTING,
                                        FILE_ATTRIBUT.BACKUP_SEMANTICS | FILE_ATTRIBUT.OPEN_REPARSE_POINT,
                                        IntPtr.Zero);
            if ((long)hHandle == INVALID_HANDLE_VALUE)
                checkWin32Error();

            IntPtr buf = IntPtr.Zero;
            try
            {
                //Setting up data structure REPARSE_GUID_DATA_BUFFER
                REPARSE_GUID_DATA_BUFFER rgd;
                
                rgd.ReparseTag = IO_REPARSE_TAG_MOUNT_POINT;
                rgd.ReparseDataLength = 0;
                rgd.ReparseGuid = Guid.Empty;
                rgd.Reserved = 0;

                //Marshal structure in unmanaged space for DeviceIoControl
                buf = Marshal.AllocHGlobal(Marshal.SizeOf(rgd));
                // The buffer is freshly allocated, so passing true asks StructureToPtr to free old
                // contents at that address first.
                Marshal.StructureToPtr(rgd, buf, true);
                uint lpBytesReturned;
                uint nInBufferSize = Convert.ToUInt32(Marshal.SizeOf(rgd));
                // With the values shown, the control code is (0x9 << 16) | (0 << 14) | (0x2B << 2)
                // | 0, which is 0x90000 | 0xAC = 0x900AC.
                uint ctrlCode = CTL_CODE(
                    /*FILE_DEVICE_FILE_SYSTEM*/0x9,
                    /*FSCTL_DELETE_REPARSE_POINT*/0x2B,
                    /*METHOD_BUFFERED*/0x0,
                    /*FILE_ANY_ACCESS*/0x0);

                // The request passes only the tag header as input and expects no output.
                if (!deviceIoControl(hHandle,
                                    ctrlCode,
                                    buf,
                                    nInBufferSize,
                                    IntPtr.Zero,
                                    0,
                                    out lpBytesReturned,
                                    IntPtr.Zero))
                    throw new Exception(string.Format("Cannot remove reparse point '{0}'!", path),
                                            new Win32Exception());
            }
            finally
            {
                // The handle is closed and the unmanaged buffer freed on success and on throw
                // alike.
                closeHandle(hHandle);
                if (buf != IntPtr.Zero) 
                    Marshal.FreeHGlobal(buf);
            }
		}

        /// <summary>
        /// Deletes every file of the given name in the folder and all its subfolders, e.g. the
        /// index files a mail server builds again when a folder is opened.
        /// </summary>
        /// <param name="path">The folder to search.</param>
        /// <param name="fileName">The name of the files to delete.</param>
        /// <exception cref="DirectoryNotFoundException">Path is not exists.</exception>
        public static void DeleteAllFileEntiresFromTree(string path, string fileName)
        {
            foreach (string file in Directory.GetFiles(path, fileName, SearchOption.AllDirectories))
                File.Delete(file);
        }
        #endregion 

        #region Private methods

        static string[] getFilesWithoutExtension(string path)
		{
            if (path == null) throw new ArgumentNullException("path");
            if (path == String.Empty) throw new ArgumentException("Argument 'path' contains empty string");

            ArrayList list = new ArrayList();

            // Filters the full file list and keeps names where Path.GetExtension is empty, so "a."
            // and "a" both qualify.
            foreach (string file in GetFiles(path))
                if (Path.GetExtension(file) == String.Empty)
                    list.Add(file);

            return (string[])list.ToArray(typeof(string));
		}

        static string getLongPathName(string path)
		{
            if (path == null) throw new ArgumentNullException("path");
            if (path == String.Empty) throw new ArgumentException("path");

            // With no buffer, the call returns the size needed in characters, counting the
            // terminating null. Zero means it failed.
            int len = getLongPathName(path, null, 0);
            if (len == 0) checkWin32Error();

            StringBuilder lpLongPath = new StringBuilder(len);
            // The second call fills the buffer and returns the length without the null.
            len = getLongPathName(path, lpLongPath, len);
            if (len == 0) checkWin32Error();

            return lpLongPath.ToString();
		}

        static string normalizeSeparator(string path)
		{
            if (path == null) throw new ArgumentNullException("path");
            if (path == String.Empty) throw new ArgumentException("path");

            return path.Replace(Path.AltDirectorySeparatorChar, Path.DirectorySeparatorChar);
		}

        /// <summary>
        /// Creates a directory in the specified path.
        /// </summary>
        /// <param name="path">The path to create.</param>
        /// <exception cref="ArgumentNullException">Argument is null.</exception>
        /// <exception cref="ArgumentException">Argument is invalid.</exception>
        static void createDirectory(string path)
		{
            if (path == null) throw new ArgumentNullException("path");
            if (path == String.Empty) throw new ArgumentException("path");

			char[] seps = new char[] {Path.AltDirectorySeparatorChar,
			                             Path.DirectorySeparatorChar};

            // The prefix is removed before splitting, so its backslashes do not produce empty
            // leading segments.
            string[] dirs = isUnlimitPath(path) ? removeUnlimitPrefix(path).Split(seps) : path.Split(seps);
            
            // Rebuilding starts from the first segment, such as "C:", with \\?\ and a trailing
            // backslash added. Example: \\?\C:\a\b gives \\?\C:\ then \\?\C:\a then \\?\C:\a\b.
            string curDir = String.Concat(m_extendLimitPrefix + dirs[0], Path.DirectorySeparatorChar);
            int first = 1;
            // A network path starts from \\?\UNC\server\share, which must already exist.
            if (path.IndexOf(m_extendUNCLimitPrefix) == 0 && dirs.Length > 2)
            {
                curDir = String.Concat(m_extendUNCLimitPrefix + dirs[1] + Path.DirectorySeparatorChar + dirs[2],
                                        Path.DirectorySeparatorChar);
                first = 3;
            }
			for(int i = first; i < dirs.Length; i++)
			{
				// Empty segments from doubled or trailing separators are skipped.
				if (dirs[i] != String.Empty)
				{
					curDir = Path.Combine(curDir, dirs[i]);

					// Each missing level is created in turn, so deep paths work the way mkdir -p
					// does.
					if (!IsDirectoryExists(curDir))
                    {
						bool result = createDirectory(curDir, IntPtr.Zero);
						if (!result)
							checkWin32Error();
					}
				}
			}
		}

		static bool isUnlimitPath(string path)
		{
            if (path == null) throw new ArgumentNullException("path");
            if (path == String.Empty) throw new ArgumentException("path");

            return path.IndexOf(m_extendLimitPrefix) == 0 || path.IndexOf(m_extendUNCLimitPrefix) == 0;
		}

		static string convertToUnlimitPath(string path)
		{
            if (path == null) throw new ArgumentNullException("path");
            if (path == String.Empty) throw new ArgumentException("path");

            // A path that already has the prefix is returned as it is, so converting twice is
            // harmless.
            if (path.IndexOf(m_extendLimitPrefix) == 0 || path.IndexOf(m_extendUNCLimitPrefix) == 0)
                return path;
			// A path starting with two backslashes is a network path. Example: \\srv\share\x
			// becomes \\?\UNC\srv\share\x.
			if (path.IndexOf(@"\\") != 0)
				return m_extendLimitPrefix + path;
			else
				return m_extendUNCLimitPrefix + path.Substring(2, path.Length - 2);
		}

		static string removeUnlimitPrefix(string path)
		{
            if (path == null) throw new ArgumentNullException("path");
            if (path == String.Empty) throw new ArgumentException("path");

            // Replace removes every occurrence, not just the leading one.
            if (path.IndexOf(m_extendLimitPrefix) == 0)
                return path.Replace(m_extendLimitPrefix, String.Empty);
			if (path.IndexOf(m_extendUNCLimitPrefix) == 0)
				return path.Replace(m_extendUNCLimitPrefix, String.Empty);

            return path;
		}

		/// <summary>
		/// Reads len bytes from ptr. The caller must make sure that many bytes can be read.
		/// </summary>
		unsafe static byte[] intPtrToByteArray(IntPtr ptr , int len)
		{
            byte[] b = new byte[len];
			for(int i = 0; i < len; i++)
				b[i] = ((byte*)((void*)ptr))[i];

            return b;
		}

		static uint CTL_CODE(uint DeviceType, uint Function, uint Method, uint Access)
		{
            // The standard Windows layout: device type in bits 16 and up, access in bits 14-15,
            // function in bits 2-13, method in bits 0-1.
            return ((DeviceType << 16) | (Access << 14) | (Function << 2) | Method);
		}

        static string generateTempFileName(string path, string preFix, string postFix, long curIndex)
        {
            // The name is prefix + number + suffix. Example: prefix "bk" and number 42 with ".tmp"
            // give bk42.tmp.
            string ret = Path.Combine(path, preFix + curIndex.ToString() + postFix);
            // Returns null if any entry, file or folder, already has the name, so the caller tries
            // the next number.
            if (IsFileExists(ret) || IsDirectoryExists(ret))
                return null;

            // CreateNew creates an empty file and closes it at once, so the name is taken before
            // it is returned. If the file appears in the meantime, it throws instead of reusing
            // it.
            using (FileStream fs = new FileStream(ret, FileMode.CreateNew))
            {
                return ret;
            }
         }
        #endregion

        public static string generateTempFileName(string path, string preFix, string postFix)
        {
            // The lowest 16 bits of the clock pick the starting number, from 0 to 65535, so calls
            // at different times start at different numbers.
            long startPosition = DateTime.Now.Ticks & 0xffff;

            string fileName;

            // Counts up from the start value, then wraps to 0 below, so each number in the range
            // is tried at most once.
            for (long tick = startPosition; tick < 0xffff; ++tick)
            {
                if ((fileName = generateTempFileName(path, preFix, postFix, tick)) != null)
                    return fileName;
            }

            for (long tick = 0; tick < startPosition; ++tick)
            {
                if ((fileName = generateTempFileName(path, preFix, postFix, tick)) != null)
                    return fileName;
            }

            // Thrown only after every candidate name in the folder is already in use.
            throw new Exception("Can't generate temp filename in directory '" + path + "'");
        }

        public static string generateTempFileName(string path, string preFix)
        {
            return generateTempFileName(path, preFix, ".tmp");
        }

        static string generateTempDirName(string path, string preFix, string postFix, long curIndex)
        {
            // The same naming scheme as for temp files, but a folder is created to take the name.
            string ret = Path.Combine(path, preFix + curIndex.ToString() + postFix);
            if (IsDirectoryExists(ret) || IsFileExists(ret))
                return null;

            // CreateDirectory without overwrite. The name was free when checked.
            CreateDirectory(ret);
            return ret;
        }

        public static string generateTempDirName(string path, string preFix, string postFix)
        {
            // The same start-and-wrap search as in generateTempFileName.
            long startPosition = DateTime.Now.Ticks & 0xffff;

            string dirName;

            for (long tick = startPosition; tick < 0xffff; ++tick)
            {
                if ((dirName = generateTempDirName(path, preFix, postFix, tick)) != null)
                    return dirName;
            }

            for (long tick = 0; tick < startPosition; ++tick)
            {
                if ((dirName = generateTempDirName(path, preFix, postFix, tick)) != null)
                    return dirName;
            }

            throw new Exception("Can't generate temp filename in directory '" + path + "'");
        }

        public static string generateTempDirName(string path, string preFix)
        {
            return generateTempDirName(path, preFix, ".tmp");
        }
    }
}
