/*
 * Publishes a local directory over HTTPS and later removes it again. Publishing creates a
 * temporary Windows account, gives it read access, and adds an IIS virtual directory under the
 * control panel site, which is found through the IIS ADSI provider. PublishDirectory runs its
 * steps in order: check the arguments, create the account if it is missing, grant rights, and on
 * major OS version 6 deploy the embedded web.config and give psaadm read access, then create the
 * virtual directory. UnPublishDirectory and CleanupSystem both end in unpublishDirectory, which
 * removes the virtual directory, revokes rights and deletes the account, logging and skipping any
 * step that fails. The site id is looked up once and cached in static state shared by every
 * instance.
 */
namespace WinAgent
{
	using System;
	using System.Collections;
	using System.Collections.Generic;
	using System.DirectoryServices;
	using System.Reflection;
	using System.Runtime.CompilerServices;
	using System.Runtime.InteropServices;
	using System.Security.AccessControl;
	using System.Security.Principal;
	using System.IO;
	using ForeignMigratorCore;
	using ForeignMigratorCore.Logger;
	using ixvarel;

	/// <summary>
	/// Class contains methods for publishing directories via HTTPS and its cleanup
	/// </summary>
	public sealed partial class HttpsRemoteFileSystemProvider
	{
		/// <summary>
		/// The site is matched by this value among the ServerComment values of the IIS web servers,
		/// in getSiteIdByServerComment.
		/// </summary>
		private const string c_pleskSiteName = "PleskControlPanel";
		private const string c_psaadmLogin = "psaadm";
		private const string c_webConfigFilename = "web.config";
		/// <summary>
		/// Manifest resource name that deployWebConfig copies into the published directory as
		/// web.config.
		/// </summary>
		private const string c_webConfigResourceName = "WinAgent.web.config";
		private const int c_bufferSize = 4096;
		private static readonly Assembly s_currentAssembly = typeof(HttpsRemoteFileSystemProvider).Assembly;

		private static object s_syncObject = new object();
		/// <summary>
		/// Cached result of the site lookup; null means it has not been looked up yet. A result of
		/// 0 (no matching site) is cached as well, so the lookup is not repeated.
		/// </summary>
		private static int? s_pleskControlPanelSiteId = null;

		/// <summary>
		/// Lazily resolves the site id under s_syncObject, so concurrent first callers do only one
		/// metabase scan and every caller sees the same value.
		/// </summary>
		private static int pleskControlPanelSiteId
		{
			get
			{
				lock (s_syncObject)
				{
					if (s_pleskControlPanelSiteId != null)
						return s_pleskControlPanelSiteId.Value;

					s_pleskControlPanelSiteId = getSiteIdByServerComment(c_pleskSiteName);
					Logger.Debug("PleskControlPanel site id", s_pleskControlPanelSiteId.Value.ToString());
					return s_pleskControlPanelSiteId.Value;
				}
			}
		}

		#region Interface

		/// <summary>
		/// Publish directory to virtual directory via HTTPS server
		/// </summary>
		/// <exception cref="DirectoryNotFoundException">when directory for file reading does not exists.</exception>
		/// <exception cref="ArgumentException">when login, password or directory names are empty.</exception>
		public void PublishDirectory(
				string login,
				string password,
				string vdirName,
				string targetDirName)
		{
			// All four arguments are checked before any system change is made, so bad input leaves
			// no account, ACL or virtual directory behind.
			if (string.IsNullOrEmpty(login))
				throw new ArgumentException("System user login is empty", "login");
			if (string.IsNullOrEmpty(password))
				throw new ArgumentException("System user password is empty", "password");
			if (string.IsNullOrEmpty(vdirName))
				throw new ArgumentException("IIS virtual directory is empty", "vdirName");
			if (string.IsNullOrEmpty(targetDirName))
				throw new ArgumentException("Target directory on file system is empty string", "targetDirName");

			if (!FileUtils.IsDirectoryExists(targetDirName))
				throw new DirectoryNotFoundException("Specified directory " + targetDirName + " does not exist",
					new DirectoryNotFoundException(targetDirName));

			// An account that already exists is reused as it is, and the given password is only
			// applied when the account is created here.
			if (!Legacy.Advapi32.User.Exists(login))
				Legacy.Advapi32.User.Add(
					login,
					password,
					targetDirName,
					"Northwind Panel Miration Manager temporary user");

			// Adds an inheritable read rule for the account, so every file and subfolder of the
			// target can be read through it.
			grantAccessRights(login, targetDirName);

			OperatingSystem os = Environment.OSVersion;
			// The web.config and psaadm steps run only when the platform is not Unix and the OS
			// major version is exactly 6.
			if (os.Platform != PlatformID.Unix && os.Version.Major == 6)
			{
				deployWebConfig(targetDirName);
				// Must follow deployWebConfig, because this also sets an ACL on the web.config
				// file, and building a FileSecurity for a missing file fails.
				grantAccessRightsToPsaadm(targetDirName);
			}

			// The bool result is ignored: if the virtual directory already exists, it is kept with
			// its current settings.
			createVDir(pleskControlPanelSiteId, vdirName, targetDirName);
		}

		/// <summary>
		/// Unpublish virtual directory
		/// </summary>
		/// <exception cref="ArgumentException">when login or vdir names are empty.</exception>
		public void UnPublishDirectory(string login, string vdirName, string targetDirName)
		{
			if (string.IsNullOrEmpty(login))
				throw new ArgumentException("System user login is empty", "login");
			if (string.IsNullOrEmpty(vdirName))
				throw new ArgumentException("IIS virtual directory is empty", "vdirName");
			if (string.IsNullOrEmpty(targetDirName))
				throw new ArgumentException("Target directory on file system is empty string", "targetDirName");

			// The static helper is shared with CleanupSystem, which has no instance.
			unpublishDirectory(login, vdirName, targetDirName);
		}

		/// <summary>
		/// Best-effort teardown: each step has its own try block, so a failure is logged and the
		/// next step still runs. The virtual directory is removed first, then the ACLs, and the
		/// account is deleted last.
		/// </summary>
		private static void unpublishDirectory(string login, string vdirName, string targetDirName)
		{
			try
			{
				removeVDir(pleskControlPanelSiteId, vdirName);
				Logger.Debug("Virtual directory removed");
			}
			catch (Exception e)
			{
				Logger.IgnoreError(string.Format("Unable to remove IIS virtual directory {0} from site {1}", vdirName, c_pleskSiteName), e);
			}

			try
			{
				// ACL changes are skipped when the directory is already gone, but the account is
				// still deleted below.
				if (Directory.Exists(targetDirName))
				{
					try
					{
						revokeAccessRights(login, targetDirName);
						Logger.Debug("User access revoked");
					}
					catch (Exception e)
					{
						Logger.IgnoreError(string.Format("Unable to revoke {0} user access from {1}", login, targetDirName), e);
					}

					try
					{
						OperatingSystem os = Environment.OSVersion;
						if (os.Platform != PlatformID.Unix && os.Version.Major == 6)
						{
							revokeAccessRightsToPsaadm(targetDirName);
							Logger.Debug("psaadm access revoked");
						}
					}
					catch (Exception e)
					{
						Logger.IgnoreError(string.Format("Unable to revoke {0} user access from {1}", c_psaadmLogin, targetDirName), e);
					}
				}
			}
			catch (Exception e)
			{
				Logger.IgnoreError(string.Format("Unable to revoke system users access from {0}", targetDirName), e);
			}

			try
			{
				Legacy.Advapi32.User.Delete(login);
				Logger.Debug("User removed");
			}
			catch (Exception e)
			{
				Logger.IgnoreError(string.Format("Unable remove system user {0}", login), e);
			}
		}

		/// <summary>
		/// Cleanup all Migrator HTTPS settings
		/// </summary>
		public static void CleanupSystem()
		{
			// Finds leftover published directories without knowing their logins. It scans virtual
			// directories whose names start with "pmm" (the prefix used by
			// RemoteFileSystem.CreateHttps), records each one's target path, and takes the login
			// from "pmm" accounts found in that target's ACL.
			try
			{
				var vdirTargetDir = new Dictionary<string, string>();
				var vdirLogin = new Dictionary<string, string>();

				using (var pleskCpSite = new DirectoryEntry(
					"IIS://localhost/W3SVC/" + pleskControlPanelSiteId.ToString() + "/ROOT"))
				{
					foreach (DirectoryEntry child in pleskCpSite.Children)
					{
						try
						{
							// Only virtual directories are considered. The name check ignores
							// case, so "PMMabc" matches as well as "pmmabc".
							if (child.SchemaClassName != "IIsWebVirtualDir" || !child.Name.StartsWith("pmm", StringComparison.OrdinalIgnoreCase))
								continue;

							Logger.Debug(string.Format("Found virtual directory to cleanup {0}", child.Name));

							var targetDir = child.Properties["Path"].Value.ToString();
							Logger.Debug(string.Format("Virtual directory target {0}", targetDir));

							// A virtual directory whose target no longer exists is not recorded,
							// so it is left in place.
							if (!Directory.Exists(targetDir))
								continue;

							vdirTargetDir[child.Name] = targetDir;

							var targetDirInfo = new DirectoryInfo(targetDir);
							DirectorySecurity dirSecurity = targetDirInfo.GetAccessControl();

							// Both explicit and inherited rules are read, translated to account
							// names.
							foreach (FileSystemAccessRule fileSystemAccessRule in
								dirSecurity.GetAccessRules(true, true, typeof(NTAccount)))
							{
								Logger.Debug(fileSystemAccessRule.IdentityReference.ToString());
								var ntAccount = fileSystemAccessRule.IdentityReference as NTAccount;

								// Path.GetFileName keeps the part after the last backslash. For
								// example, "HOST\pmm0123456789abcd" gives "pmm0123456789abcd",
								// which must start with "pmm" and exist as a local account.
								if (ntAccount != null && Path.GetFileName(ntAccount.ToString()).StartsWith("pmm", StringComparison.OrdinalIgnoreCase) &&
									Legacy.Advapi32.User.Exists(Path.GetFileName(ntAccount.ToString())))
								{
									Logger.Debug(string.Format("System user {0}", ntAccount.ToString()));
									// If several rules match, the last one read wins, and the full
									// "DOMAIN\name" form is stored as the login.
									vdirLogin[child.Name] = ntAccount.ToString();
								}
							}
						}
						catch (Exception e)
						{
							Logger.IgnoreError(e);
						}
					}
				}

				// Unpublishing happens only after the enumeration has finished and the site entry
				// is disposed, so entries are not deleted from the collection being walked.
				foreach (var vdrName in vdirTargetDir.Keys)
				{
					try
					{
						unpublishDirectory(vdirLogin[vdrName], vdrName, vdirTargetDir[vdrName]);
					}
					catch (Exception e)
					{
						Logger.IgnoreError("Unable to unpublish virtual directory " + vdrName, e);
					}
				}
			}
			catch (Exception e)
			{
				Logger.IgnoreError(e);
			}
		}

		#endregion

		#region IIS configuration

		/// <summary>
		/// Property names of IIS object data
		/// </summary>
		private class IISObjectProperties
		{
			/// <summary>
			/// Type of IIS object
			/// </summary>
			public const string KeyType = "KeyType";
		}

		/// <summary>
		/// Property names of IIS Web server data
		/// </summary>
		private class IISWebServerProperties : IISObjectProperties
		{
			/// <summary>
			/// Name of web site
			/// </summary>
			public const string ServerComment = "ServerComment";
		}

		/// <summary>
		/// Property names of IIS virtual directory data
		/// </summary>
		private class IISWebVirtualDirProperties : IISObjectProperties
		{
			public const string Path = "Path"; // Virtual directory path on file system
			/// <summary>
			/// Metabase property names that createVDir writes through setDeProperty or clears
			/// directly.
			/// </summary>
			public const string AuthFlags = "AuthFlags";
			public const string AccessFlags = "AccessFlags";
			public const string AccessSSLFlags = "AccessSSLFlags";
			public const string DirBrowseFlags = "DirBrowseFlags";
			public const string DontLog = "DontLog";
			public const string ContentIndexed = "ContentIndexed";
			public const string HttpExpires = "HttpExpires";
			public const string HttpCustomHeaders = "HttpCustomHeaders";
			public const string MimeMap = "MimeMap";
			public const string DefaultDoc = "DefaultDoc";
			public const string ScriptMaps = "ScriptMaps";
		}

		/// <summary>
		/// COM class for the ADSI MIME map object. Its two properties are bound to dispatch ids 5
		/// and 4 and are read and written on the native object, with no managed body.
		/// </summary>
		[ComImport]
		[Guid("9036B028-A780-11D0-9B3D-0080C710EF95")]
		[ClassInterface(ClassInterfaceType.None)]
		[TypeLibType(TypeLibTypeFlags.FCanCreate)]
		public class MimeMapClass : MimeMap, IISMimeType
		{
			[DispId(5)]
			public virtual extern string Extension { [MethodImpl(MethodImplOptions.InternalCall), DispId(5)] [return: MarshalAs(UnmanagedType.BStr)] get; [MethodImpl(MethodImplOptions.InternalCall)] [param: MarshalAs(UnmanagedType.BStr), In] [DispId(5)] set; }
			[DispId(4)]
			public virtual extern string MimeType { [MethodImpl(MethodImplOptions.InternalCall), DispId(4)] [return: MarshalAs(UnmanagedType.BStr)] get; [MethodImpl(MethodImplOptions.InternalCall)] [param: MarshalAs(UnmanagedType.BStr), In] [DispId(4)] set; }
		}

		/// <summary>
		/// Dual COM interface that MimeMapClass implements, exposing the same two string properties
		/// by the same dispatch ids.
		/// </summary>
		[Guid("9036B027-A780-11D0-9B3D-0080C710EF95")]
		[ComImport]
		[TypeLibType(TypeLibTypeFlags.FDual | TypeLibTypeFlags.FDispatchable)]
		public interface IISMimeType
		{
			[DispId(4)]
			string MimeType { [MethodImpl(MethodImplOptions.InternalCall), DispId(4)] [return: MarshalAs(UnmanagedType.BStr)] get; [MethodImpl(MethodImplOptions.InternalCall), DispId(4)] [param: MarshalAs(UnmanagedType.BStr), In] set; }
			[DispId(5)]
			string Extension { [MethodImpl(MethodImplOptions.InternalCall), DispId(5)] [return: MarshalAs(UnmanagedType.BStr)] get; [MethodImpl(MethodImplOptions.InternalCall), DispId(5)] [param: MarshalAs(UnmanagedType.BStr), In] set; }
		}

		/// <summary>
		/// Walks the children of W3SVC and returns the numeric name of the first web server whose
		/// ServerComment values include serverComment as a whole value, not as a substring. It
		/// returns 0 when none matches.
		/// </summary>
		private static int getSiteIdByServerComment(string serverComment)
		{
			if (serverComment == null)
				throw new ArgumentNullException("serverComment");
			if (serverComment == string.Empty)
				throw new ArgumentException("serverComment is empty string");

			using (DirectoryEntry iisWebServer = new DirectoryEntry("IIS://localhost/W3SVC"))
			{
				foreach (DirectoryEntry de in iisWebServer.Children)
				{
					if (de.Properties[IISWebServerProperties.KeyType].IndexOf("IIsWebServer") != -1 &&
						de.Properties[IISWebServerProperties.ServerComment].IndexOf(serverComment) != -1)
					{
						// IIS names site nodes by their numeric id, so the node name parses as the
						// site id; for example, a node named "3" gives 3.
						return int.Parse(de.Name);
					}
				}
			}

			return 0;
		}

		/// <summary>
		/// Builds one MIME map entry for the MimeMap property. Because it is not an ICollection,
		/// setDeProperty stores it as a single value.
		/// </summary>
		private static MimeMapClass createMimeMapInstance(string extension, string mimeType)
		{
			MimeMapClass mimeMap = new MimeMapClass();
			mimeMap.Extension = extension;
			mimeMap.MimeType = mimeType;
			return mimeMap;
		}

		/// <summary>
		/// Creates new virtual directory or do nothing whether virtual directory is exists
		/// </summary>
		/// <returns>false - when virtual directory is exists, true - new virtual directory is created</returns>
		private static bool createVDir(int siteId, string vdirName, string vdirTarget)
		{
			if (vdirName == null)
				throw new ArgumentNullException("vdirName");
			if (vdirName == string.Empty)
				throw new ArgumentException("vdirName is empty string");

			if (vdirTarget == null)
				throw new ArgumentNullException("vdirTarget");
			if (vdirTarget == string.Empty)
				throw new ArgumentException("vdirTarget is empty string");

			// An existing virtual directory is left untouched and reported with false.
			if (isDirectoryEntryExists(getFullVDirName(siteId, vdirName)))
				return false;

			// Up to 5 attempts are made for COMException, with 1 s between them, and each attempt
			// creates the child again from the site root.
			for (int attemptNumber = 0; attemptNumber < 5; attemptNumber++)
			{
				try
				{
					using (DirectoryEntry siteRoot = new DirectoryEntry("IIS://localhost/W3SVC/" + siteId.ToString() + "/ROOT"))
					using (DirectoryEntry vdir = siteRoot.Children.Add(vdirName, "IIsWebVirtualDir"))
					{
						// Path is the file-system target. The numeric flag values below are
						// written as they are, replacing any value inherited from the site.
						setDeProperty(vdir, IISWebVirtualDirProperties.Path, vdirTarget);
						setDeProperty(vdir, IISWebVirtualDirProperties.AuthFlags, 2);
						setDeProperty(vdir, IISWebVirtualDirProperties.AccessSSLFlags, 8);
						setDeProperty(vdir, IISWebVirtualDirProperties.AccessFlags, 513);
						setDeProperty(vdir, IISWebVirtualDirProperties.DirBrowseFlags, 2147483648u);
						setDeProperty(vdir, IISWebVirtualDirProperties.DontLog, 1);
						setDeProperty(vdir, IISWebVirtualDirProperties.ContentIndexed, 0);
						setDeProperty(vdir, IISWebVirtualDirProperties.HttpExpires, string.Empty);

						// Leaves exactly one MIME mapping, ".*" to application/octet-stream, and
						// empties script maps, custom headers and default documents.
						vdir.Properties[IISWebVirtualDirProperties.MimeMap].Clear();
						setDeProperty(vdir, IISWebVirtualDirProperties.MimeMap, createMimeMapInstance(".*", "application/octet-stream"));
						vdir.Properties[IISWebVirtualDirProperties.ScriptMaps].Clear();
						vdir.Properties[IISWebVirtualDirProperties.HttpCustomHeaders].Clear();
						vdir.Properties[IISWebVirtualDirProperties.DefaultDoc].Clear();

						// Commit is retried up to 200 times on FileLoadException with 300 ms
						// pauses, which is at most 199 × 300 ms ≈ 60 s of waiting before the 200th
						// failure is rethrown.
						for (int i = 0; i < 200; i++)
						{
							try
							{
								vdir.CommitChanges();
								break;
							}
							catch (FileLoadException e)
							{
								if (i == 199)
									throw;

								Logger.IgnoreError(e);
								System.Threading.Thread.Sleep(300);
							}
						}
					}
				}
				catch (FileLoadException)
				{
					// A FileLoadException that reaches here has already used up its 200 commit
					// tries, so it is not retried by the outer loop.
					throw;
				}
				catch (COMException ce)
				{
					// The fifth COM failure (attemptNumber 4) is rethrown. Earlier ones are logged
					// and retried after 1 s.
					if (attemptNumber == 4)
						throw;

					Logger.IgnoreError(ce);
					System.Threading.Thread.Sleep(1000);
					continue;
				}

				break;
			}
			return true;
		}

		/// <summary>
		/// Removes virtual directory or do nothing whether virtual directory does not exists
		/// </summary>
		private static void removeVDir(int siteId, string vdirName)
		{
			if (vdirName == null)
				throw new ArgumentNullException("vdirName");
			if (vdirName == string.Empty)
				throw new ArgumentException("vdirName is empty string");

			string fullVDirName = getFullVDirName(siteId, vdirName);

			Logger.Debug("Removing " + fullVDirName);

			// Removing a virtual directory that does not exist, or whose existence check raised a
			// COMException, is a no-op.
			if (!isDirectoryEntryExists(fullVDirName))
				return;

			// DeleteTree gets 3 attempts. COMException and FileLoadException are retried after 1
			// s, and any other exception is rethrown at once.
			for (int attemptNumber = 0; attemptNumber < 3; attemptNumber++)
			{
				try
				{
					using (DirectoryEntry vdir = new DirectoryEntry(fullVDirName))
						vdir.DeleteTree();
				}
				catch (Exception e)
				{
					if (e is COMException || e is FileLoadException)
					{
						if (attemptNumber == 2)
							throw;

						Logger.IgnoreError(e);
						System.Threading.Thread.Sleep(1000);
						continue;
					}
					else
						throw;
				}

				break;
			}
		}

		private static string getFullVDirName(int siteId, string vdirName)
		{
			return string.Format("IIS://localhost/W3SVC/{0}/ROOT/{1}", siteId, vdirName.TrimStart('/'));
		}

		#endregion

		#region Permissions

		/// <summary>
		/// Removes all permissions
		/// </summary>
		private static void revokeAccessRights(string login, string home)
		{
			if (string.IsNullOrEmpty(login))
				throw new ArgumentException("Login is empty", "login");
			if (string.IsNullOrEmpty(home))
				throw new ArgumentException("User home directory is empty", "home");

			// Reads the directory's current access rules, changes them, then writes the whole set
			// back with SetAccessControl.
			DirectorySecurity dirSecurity = new DirectorySecurity(home, AccessControlSections.Access);
			// RemoveAccessRuleAll drops every Allow rule for the account whatever its rights, so
			// the Read value here does not limit what is removed.
			dirSecurity.RemoveAccessRuleAll(new FileSystemAccessRule(login, FileSystemRights.Read, AccessControlType.Allow));

			Directory.SetAccessControl(home, dirSecurity);
		}

		/// <summary>
		/// Grants permission to access to login user
		/// </summary>
		private static void grantAccessRights(string login, string home)
		{
			if (string.IsNullOrEmpty(login))
				throw new ArgumentException("Login is empty", "login");
			if (string.IsNullOrEmpty(home))
				throw new ArgumentException("User home directory is empty", "home");

			DirectorySecurity dirSecurity = new DirectorySecurity(home, AccessControlSections.Access);
			// Container and object inheritance make the read rule apply to all subfolders and
			// files as well.
			dirSecurity.AddAccessRule(
				new FileSystemAccessRule(
					login,
					FileSystemRights.Read,
					InheritanceFlags.ContainerInherit | InheritanceFlags.ObjectInherit,
					PropagationFlags.None,
					AccessControlType.Allow));

			Directory.SetAccessControl(home, dirSecurity);
		}

		/// <summary>
		/// Grants permissions for psaadm
		/// </summary>
		private static void grantAccessRightsToPsaadm(string directory)
		{
			// Directories under MigratorConfig.PleskInstallDir are skipped, using a case-sensitive
			// prefix check.
			if (directory.StartsWith(MigratorConfig.PleskInstallDir))
				return;

			NTAccount psaadm = new NTAccount(c_psaadmLogin);

			// Directory permissions
			DirectorySecurity dirSecurity = new DirectorySecurity(directory, AccessControlSections.Access);
			// This rule has no inheritance flags, so it covers the directory itself, and
			// web.config gets its own rule below.
			dirSecurity.AddAccessRule(new FileSystemAccessRule(psaadm, FileSystemRights.Read, AccessControlType.Allow));

			Directory.SetAccessControl(directory, dirSecurity);

			// web.config
			string webConfigPath = Path.Combine(directory, c_webConfigFilename);
			// Expects web.config to exist, which PublishDirectory ensures by calling
			// deployWebConfig first.
			FileSecurity fileSecurity = new FileSecurity(webConfigPath, AccessControlSections.Access);
			fileSecurity.AddAccessRule(new FileSystemAccessRule(psaadm, FileSystemRights.Read, AccessControlType.Allow));
			File.SetAccessControl(webConfigPath, fileSecurity);
		}

		/// <summary>
		/// Revokes psaadm permission
		/// </summary>
		private static void revokeAccessRightsToPsaadm(string directory)
		{
			if (directory.StartsWith(MigratorConfig.PleskInstallDir))
				return;

			NTAccount psaadm = new NTAccount(c_psaadmLogin);

			// Directory permissions
			DirectorySecurity dirSecurity = new DirectorySecurity(directory, AccessControlSections.Access);
			// As in revokeAccessRights, every Allow rule for psaadm is removed, so FullControl is
			// only a placeholder for the account and type.
			dirSecurity.RemoveAccessRuleAll(new FileSystemAccessRule(psaadm, FileSystemRights.FullControl, AccessControlType.Allow));

			Directory.SetAccessControl(directory, dirSecurity);

			// web.config
			string webConfigPath = Path.Combine(directory, c_webConfigFilename);
			// Unlike the grant, the file rule is skipped when web.config is missing.
			if (!FileUtils.IsFileExists(webConfigPath))
				return;

			FileSecurity fileSecurity = new FileSecurity(webConfigPath, AccessControlSections.Access);
			fileSecurity.RemoveAccessRuleAll(new FileSystemAccessRule(psaadm, FileSystemRights.FullControl, AccessControlType.Allow));
			File.SetAccessControl(webConfigPath, fileSecurity);
		}

		#endregion

		#region Small helpers

		/// <summary>
		/// Copies web.config resource to target directory
		/// </summary>
		private void deployWebConfig(string targetDirName)
		{
			// FileMode.Create overwrites an existing web.config, and FileShare.None blocks other
			// access while the copy runs.
			using (Stream stream = s_currentAssembly.GetManifestResourceStream(c_webConfigResourceName))
			using (FileStream fileStream = File.Open(Path.Combine(targetDirName, c_webConfigFilename),
				FileMode.Create, FileAccess.Write, FileShare.None))
			{
				var buffer = new byte[c_bufferSize];
				int bytesRead;
				// Copies in 4096-byte chunks, writing only the bytesRead filled by each read,
				// until Read returns 0.
				while ((bytesRead = stream.Read(buffer, 0, c_bufferSize)) > 0)
					fileStream.Write(buffer, 0, bytesRead);
			}
		}

		/// <summary>
		/// Checks whether exists <see cref="DirectoryEntry"/> with specified path or not
		/// </summary>
		private static bool isDirectoryEntryExists(string path)
		{
			if (path == null)
				throw new ArgumentNullException("path");
			if (path == string.Empty)
				throw new ArgumentException("path is empty string");

			try
			{
				// A COMException from the existence check is logged and treated as absent.
				return DirectoryEntry.Exists(path);
			}
			catch (COMException cex)
			{
				Logger.IgnoreError(cex);
				return false;
			}
		}

		/// <summary>
		/// Sets specified directory entry property
		/// </summary>
		private static void setDeProperty(DirectoryEntry entry, string propertyName, object value)
		{
			if (entry == null)
				throw new ArgumentNullException("entry");
			if (propertyName == null)
				throw new ArgumentNullException("propertyName");
			if (propertyName == string.Empty)
				throw new ArgumentException("propertyName is empty string");

			// Replaces rather than appends: old values are cleared first.
			entry.Properties[propertyName].Clear();

			// Collections are stored as multiple values. A string is not an ICollection, so "Path"
			// is stored as one value.
			if (value is ICollection)
			{
				foreach (object o in (ICollection)value)
					entry.Properties[propertyName].Add(o);
			}
			else
				entry.Properties[propertyName].Add(value);
		}

		#endregion
	}
}
