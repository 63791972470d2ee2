/*
 * Gives remote callers plain read access to the local file system: existence checks, top-level
 * listings, a directory's last name segment and a read-only stream over a file.
 */
using System;
using System.IO;

namespace WinAgent
{
	using System;
	using ForeignMigratorCore;
	using ForeignMigratorCore.Logger;

	// Implementation of client file sender using std file functions
	public sealed class FileSender : MarshalByRefObject, IFileSender
	{
		/// <summary>
		/// In this method and the other path methods except GetStream, a null path throws
		/// ArgumentNullException and an empty one ArgumentException, before the file system is
		/// touched.
		/// </summary>
		public bool ExistsFile(string remoteFileName)
		{
			if (remoteFileName == null)
				throw new ArgumentNullException("remoteFileName");
			if (remoteFileName == string.Empty)
				throw new ArgumentException("remoteFileName");
			return File.Exists(remoteFileName);
		}
		public bool ExistsDirectory(string remoteDirectoryName)
		{
			if (remoteDirectoryName == null)
				throw new ArgumentNullException("remoteDirectoryName");
			if (remoteDirectoryName == string.Empty)
				throw new ArgumentException("remoteDirectoryName");
			return Directory.Exists(remoteDirectoryName);
		}
		public string DirectoryShortName(string remoteDirectoryName)
		{
			if (remoteDirectoryName == null)
				throw new ArgumentNullException("remoteDirectoryName");
			if (remoteDirectoryName == string.Empty)
				throw new ArgumentException("remoteDirectoryName");
			// Name is the last path segment, so C:\sites\alpha gives "alpha".
			DirectoryInfo dir = new DirectoryInfo(remoteDirectoryName);
			return dir.Name;
		}
		/// <summary>
		/// Unlike the other members, this one makes no argument checks. A missing file throws from
		/// the FileStream constructor, and the caller owns the returned stream and must dispose it.
		/// </summary>
		public FileStream GetStream(string remoteFileName)
		{
			// opening with FileShare.Read - allow other processes to read same file.
			return new FileStream(remoteFileName, FileMode.Open, FileAccess.Read, FileShare.Read);
		}
		public string[] GetFiles(string remoteDirectoryName)
		{
			if (remoteDirectoryName == null)
				throw new ArgumentNullException("remoteDirectoryName");
			if (remoteDirectoryName == string.Empty)
				throw new ArgumentException("remoteDirectoryName");
			// Returns full paths built from the given directory, not bare names, and lists only
			// the top level.
			return Directory.GetFiles(remoteDirectoryName);

		}
		public string[] GetDirectories(string remoteDirectoryName)
		{
			if (remoteDirectoryName == null)
				throw new ArgumentNullException("remoteDirectoryName");
			if (remoteDirectoryName == string.Empty)
				throw new ArgumentException("remoteDirectoryName");
			return Directory.GetDirectories(remoteDirectoryName);
		}
	}
}
