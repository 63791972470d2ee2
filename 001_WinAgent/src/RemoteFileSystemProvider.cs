/*
 * Entry point for creating and releasing remote file systems, passing the work on to
 * RemoteFileSystem. When HTTPS publishing throws, the Samba transport is used instead, so the
 * HTTPS path either succeeds or falls back.
 */
namespace WinAgent
{
	using System;
	using ForeignMigratorCore;
	using ForeignMigratorCore.Logger;

	/// <summary>
	/// Deriving from MarshalByRefObject lets callers in another application domain use this object
	/// by reference instead of a copy.
	/// </summary>
	public sealed class RemoteFileSystemProvider : MarshalByRefObject, IRemoteFileSystemProvider
	{
		/// <summary>
		/// Creates file system settings structures.
		/// Permissions for remote host will be granted.
		/// </summary>
		public FileSystemSettings CreateFileSystem(FileSystemCreationArgs args)
		{
			Logger.Debug(string.Format("Creating Remote File System settings. Path: {0}, transport: {1}",
				args.RemoteNativeDumpDirectory, args.ConnectionParameters.Transport));

			FileSystemSettings result;

			switch (args.ConnectionParameters.Transport)
			{
				case ConnectionParameters.TransportType.Https:
					try
					{
						result = RemoteFileSystem.CreateHttps(args.ConnectionParameters, args.RemoteNativeDumpDirectory);
					}
					catch (Exception e)
					{
						// Any exception from HTTPS setup is logged and swallowed, and Samba
						// settings for the same directory are returned instead.
						Logger.Debug("Unable to create HTTPS file system because of error. Trying touse Samba.", e.ToString());
						result = RemoteFileSystem.CreateSamba(args.RemoteNativeDumpDirectory);
					}
					break;
				case ConnectionParameters.TransportType.Samba:
					result = RemoteFileSystem.CreateSamba(args.RemoteNativeDumpDirectory);
					break;
				// Unknown transports fail at once, without a fallback.
				default:
					throw new InvalidOperationException(string.Format(
						"Unsupported transport type '{0}'", args.ConnectionParameters.Transport));
			}

			return result;
		}

		/// <summary>
		/// Do Remote File System clean-up.
		/// Permissions for remote host will be revoked.
		/// </summary>
		public void ReleaseFileSystem(FileSystemSettings fsSettings)
		{
			RemoteFileSystem.Release(fsSettings);
		}
	}
}
