/*
 * Builds and releases the settings a remote side uses to reach a local dump directory. The Samba
 * transport only wraps the path. HTTPS publishes the directory through
 * HttpsRemoteFileSystemProvider with a fresh login, password and virtual directory name, and
 * returns a URL built from the host name and the control panel port. Release undoes HTTPS
 * publishing using the login and URL path stored in the settings.
 */
namespace WinAgent
{
	using System;
	using Microsoft.Win32;
	using ForeignMigratorCore;
	using Legacy.Advapi32;
	using ForeignMigratorCore.Logger;

	internal static class RemoteFileSystem
	{
		public static FileSystemSettings CreateSamba(string path)
		{
			return new SambaFileSystemSettings(path);
		}

		public static FileSystemSettings CreateHttps(ConnectionParameters connParams, string path)
		{
			// "pmm" plus 14 lowercase hex characters, 17 in all, regenerated until no local
			// account has that name. The prefix is what CleanupSystem searches for.
			string login = "pmm" + Guid.NewGuid().ToString("N").ToLower().Substring(0, 14);
			while (User.Exists(login))
				login = "pmm" + Guid.NewGuid().ToString("N").ToLower().Substring(0, 14);

			string password = Password.GenerateRandomString(10);
			// "pmm" plus 32 hex characters; this becomes both the virtual directory name and the
			// URL path.
			string vdirPath = "pmm" + Guid.NewGuid().ToString("N").ToLower();

			var httpsProvider = new HttpsRemoteFileSystemProvider();
			// Forward slashes become backslashes, so "C:/dumps/a" is published as "C:\dumps\a".
			httpsProvider.PublishDirectory(login, password, vdirPath, path.Replace('/', '\\'));

			Logger.Debug(string.Format("Content of directory {0} published to virtual directory {1} with login {2}", path, vdirPath, login));

			var uri = new UriBuilder(Uri.UriSchemeHttps, connParams.m_HostName);
			uri.Port = getPleskCpPort();
			uri.Path = vdirPath;

			Logger.Debug("Url to access", uri.ToString());

			return new HttpsFileSystemSettings(
				path,
                uri.Uri,
				login,
				password);
		}

		private static ushort getPleskCpPort()
		{
			// 8443 is kept when the key or value is missing, or when reading or converting it
			// throws, for example for a value above 65535.
			ushort port = 8443;
			try
			{
				using (RegistryKey key = Registry.LocalMachine.OpenSubKey(@"SOFTWARE\PLESK\PSA Config\Config", false))
				{
					if (key != null)
						port = Convert.ToUInt16(key.GetValue("PLESKCP_PORT", port));
				}
			}
			catch (Exception e)
			{
				Logger.Debug("Unable to get Plesk Control Panel port from registry. The default value will be used", e.ToString());
			}
			return port;
		}

		public static void Release(FileSystemSettings fsSettings)
		{
			Logger.Debug(string.Format("Releasing Remote File System. Path: {0}, transport: {1}", fsSettings.PathToDump, fsSettings.TransportType));

			switch (fsSettings.TransportType)
			{
				// The settings must be the HttpsFileSystemSettings made by CreateHttps. Its
				// Uri.AbsolutePath, such as "/pmm…", serves as the virtual directory name, and the
				// leading slash is trimmed later.
				case ConnectionParameters.TransportType.Https:
					var provider = new HttpsRemoteFileSystemProvider();
					HttpsFileSystemSettings settings = (HttpsFileSystemSettings)fsSettings;
					provider.UnPublishDirectory(
						settings.Login,
						settings.Uri.AbsolutePath,
						settings.PathToDump);
					break;
				case ConnectionParameters.TransportType.Samba:
					// Nothing to do
					break;
				// Any transport other than Https or Samba is rejected.
				default:
					throw new InvalidOperationException(string.Format(
						"Unsupported transport type '{0}'", fsSettings.TransportType));
			}
		}
	}
}
