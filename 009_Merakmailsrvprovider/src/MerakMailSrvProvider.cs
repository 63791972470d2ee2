/*
 * Backs up and restores mailboxes of a mail server that keeps its settings under one of two
 * registry keys; accounts are reached through COM objects created by ProgID, and messages are read
 * and written as files on disk. The static constructor picks the registry key, and the instance
 * constructor uses the version stored there to choose which family of COM types to load. Backup
 * finds an account's folder and walks it recursively, pairing each .tmp or .imap file with flags
 * from that folder's imapindex.dat and passing its body to the writer. Restore maps each message's
 * folder to a directory, skips identical duplicates or invents a free file name, and
 * RegisterRestoredMessages later rebuilds the IMAP flag indexes. The mail root and the version are
 * cached after their first lookup.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.IO;

using MailMsgMigrMng;

using Microsoft.Win32;
using ForeignMigratorCore;

namespace Merakmailsrvprovider
{
	/// <summary>
	/// Values of the account property U_AccountType. Both atIMAP and atIMAPPOP make an account
	/// count as IMAP, which selects the inbox subfolder, "~" folders and .imap file names.
	/// </summary>
	enum MerakAccountType
	{
		atPOP3 = 0,
		atIMAPPOP = 1,
		atIMAP = 2
	}

	public class MerakMailSrvProvider : MailSrvProvider
	{
		/// <summary>
		/// Stays null when neither registry key exists, and then the constructor leaves all three
		/// COM types null.
		/// </summary>
		private static readonly string s_merakSettingsRegistryPath;
		
		/// <summary>
		/// Shared by all instances and only ever increased. It numbers the file names generated for
		/// restored messages that have no UID, starting at 1.
		/// </summary>
		private static int m_messageCount = 1;
		private Type apiClass;
		private Type accountClass;
		private Type domainClass;
		/// <summary>
		/// Filled lazily by getMerakVersion. It becomes 0.0 when the registry Version value is
		/// missing or cannot be parsed.
		/// </summary>
		private static Version m_merakVersion;

		
		static MerakMailSrvProvider()
		{
			// Tried in this order, so the first key wins when both exist.
			string[] names = new string[]
				{
					@"SOFTWARE\IceWarp\IceWarp Server",
					@"SOFTWARE\IceWarp\Merak Mail Server",
				};

			foreach (string name in names)
			{
				using (RegistryKey rk = Registry.LocalMachine.OpenSubKey(name))
				{
					if (rk != null)
					{
						s_merakSettingsRegistryPath = name;
						break;
					}
				}
			}
		}

		public MerakMailSrvProvider()
			: base(MailSrvProviderFlags.Backup | MailSrvProviderFlags.Restore | MailSrvProviderFlags.DLL)
		{
			if (s_merakSettingsRegistryPath != null)
			{
				Version ver = getMerakVersion();
				// A major version below 10, including the 0.0 fallback, selects the older ProgID
				// names. GetTypeFromProgID returns null for an unregistered ProgID, and Installed
				// checks for that.
				if (ver.Major < 10)
				{

					apiClass = Type.GetTypeFromProgID("MerakCOM.APIObject");
					accountClass = Type.GetTypeFromProgID("MerakCOM.AccountObject");
					domainClass = Type.GetTypeFromProgID("MerakCOM.DomainObject");
				}
				else
				{
					apiClass = Type.GetTypeFromProgID("IceWarpServer.APIObject");
					accountClass = Type.GetTypeFromProgID("IceWarpServer.AccountObject");
					domainClass = Type.GetTypeFromProgID("IceWarpServer.DomainObject");
				}
			}
		}

		private static string getVersion()
		{
			using (RegistryKey rk = Registry.LocalMachine.OpenSubKey(s_merakSettingsRegistryPath))
			{
				if (rk != null)
				{
					return (string)rk.GetValue("Version");
				}
				else
				{
					return null;
				}
			}
		}

		/// <summary>
		/// Parses the registry string once, so "10.4" gives Major 10. A missing value makes new
		/// Version(null) throw; that exception is logged and 0.0 is cached instead.
		/// </summary>
		private static Version getMerakVersion()
		{
			if (m_merakVersion == null)
			{
				try
				{
					m_merakVersion = new Version(getVersion());
				}
				catch (Exception ex)
				{
					MailLogger.HandleException(ex, false, true);
					m_merakVersion = new Version(0, 0);
				}

			}

			return m_merakVersion;
		}

		private static string getInstallDir()
		{
			using (RegistryKey rk = Registry.LocalMachine.OpenSubKey(s_merakSettingsRegistryPath))
			{
				if (rk != null)
				{
					return (string)rk.GetValue("InstallDir");
				}
				else
				{
					return null;
				}
			}
		}

		private string m_mailboxDir;

		/// <summary>
		/// Tries two API properties in turn, then falls back to InstallDir plus "mail": InstallDir
		/// "C:\Srv" gives "C:\Srv\mail". The result is cached per instance, and the method throws
		/// when no source gives a path.
		/// </summary>
		private string getMailDir()
		{
			if (m_mailboxDir != null)
			{
				return m_mailboxDir;
			}

			string path = null;

			object apiobj = Activator.CreateInstance(apiClass);

			try
			{
				path = apiClass.InvokeMember("GetProperty",
				   System.Reflection.BindingFlags.InvokeMethod, null, apiobj,
				   new object[] { "C_System_Storage_Dir_MailPath" }) as string;
			}
			catch (Exception ex)
			{
				MailLogger.IgnoreError(ex);
			}

			// A call that throws or returns a non-string leaves path null (the "as string" cast),
			// so the next source is tried.
			if (path == null)
			{
				try
				{
					path = apiClass.InvokeMember("GetProperty",
					   System.Reflection.BindingFlags.InvokeMethod, null, apiobj,
					   new object[] { "C_MailPath" }) as string;
				}
				catch (Exception ex)
				{
					MailLogger.IgnoreError(ex);
				}
			}

			if (path == null)
			{
				path = getInstallDir();

				if (path == null || path == string.Empty || !Directory.Exists(path))
				{
					throw new MailSrvProviderAccounException("Can not find mailbox path (IntstallDir) ");
				}
				else
				{
					path = Path.Combine(path, "mail");
				}
			}


			// A property that returned an empty string skips the InstallDir fallback and ends here
			// with an exception.
			if (path == null || path == string.Empty)
			{
				throw new MailSrvProviderAccounException("Can not find mailbox path ");
			}

			m_mailboxDir = path;

			return m_mailboxDir;
		}

		override public bool Installed
		{
			get
			{
				try
				{
					// All three COM types must have resolved; after that, the presence of the
					// registry Version value decides.
					if (apiClass == null
						|| accountClass == null
						|| domainClass == null
						)
					{
						return false;
					}

					return getVersion() != null;
				}
				catch (Exception ex)
				{
					MailLogger.Debug("MerakMailSrvProvider::Installed", ex.Message);
				}

				return false;
			}
		}

		override public string IdString
		{
			get
			{
				return "MerakMailServer";
			}
		}

		override public string Version
		{
			get
			{
				return getVersion();
			}
		}

		override public string DisplayName
		{
			get
			{
				// For example "MerakMailServer v.10.4". With no Version value the result ends in
				// "v.".
				return string.Format("{0} v.{1}", IdString, Version);
			}
		}

		override public int Priotity
		{
			get
			{
				return HIGH_PRIORITY;
			}
		}


		/// <summary>
		/// The account counts as valid when either lookup strategy in OpenAccount yields an object.
		/// </summary>
		protected override bool DoCheckAccount(CMailAccount MailAccount)
		{
			return OpenAccount(MailAccount) != null;
		}

		/// <summary>
		/// Returns null when the COM Open call reports false. Exceptions from the COM calls
		/// propagate to the caller.
		/// </summary>
		protected object OpenDomain(string domainname)
		{

			object domainobj = null;
			{
				domainobj = Activator.CreateInstance(domainClass);

				if (!(bool)domainClass.InvokeMember("Open", System.Reflection.BindingFlags.InvokeMethod, null, domainobj, new object[] { domainname }))
				{
					domainobj = null;
				}
			}

			return domainobj;
		}

		/// <summary>
		/// When the account's domain opens, the user is looked up first without the domain and then
		/// with it. Otherwise the code tries a direct open by the full user name, and if that fails
		/// it walks every domain the API reports, stopping at the first one that yields an account.
		/// </summary>
		protected object OpenAccount(CMailAccount MailAccount)
		{
			object accountobj = null;

			object domainobj = OpenDomain(MailAccount.DomainName);

			if (domainobj != null)
			{
				accountobj = domainClass.InvokeMember("OpenAccount", System.Reflection.BindingFlags.InvokeMethod, null, domainobj, new object[] { MailAccount.UserNameWithoutDomain });

				if (accountobj == null)
				{
					accountobj = domainClass.InvokeMember("OpenAccount", System.Reflection.BindingFlags.InvokeMethod, null, domainobj, new object[] { MailAccount.UserNameWithDomain });

				}
			}
			else
			{
				// Done is cleared only when the direct open fails, and that is what lets the
				// domain loop run.
				bool Done = true;

				accountobj = Activator.CreateInstance(accountClass);

				if (!(bool)accountClass.InvokeMember("Open", System.Reflection.BindingFlags.InvokeMethod, null, accountobj, new object[] { MailAccount.UserName }))
				{
					Done = false;

					object apiobj = Activator.CreateInstance(apiClass);

					int DomainCount = (int)apiClass.InvokeMember("GetDomainCount", System.Reflection.BindingFlags.InvokeMethod, null, apiobj, null);

					for (int i = 0; i < DomainCount && !Done; i++)
					{
						object oResult = apiClass.InvokeMember("GetDomain", System.Reflection.BindingFlags.InvokeMethod, null, apiobj, new object[] { i });

						if (oResult != null)
						{
							string name = (string)oResult;

							domainobj = OpenDomain(name);
							if (domainobj != null)
							{
								accountobj = domainClass.InvokeMember("OpenAccount", System.Reflection.BindingFlags.InvokeMethod, null, domainobj, new object[] { MailAccount.UserName });
							}

							if (accountobj != null)
							{
								Done = true;
							}
						}
					}
				}

				// Drops the account object that was created for the failed direct open, so the
				// caller sees null.
				if (!Done)
				{
					accountobj = null;
				}
			}

			return accountobj;
		}

		private string getMailAccountFolder(CMailAccount MailAccount, out bool IsIMap)
		{
			IsIMap = false;

			string root = getMailDir();

			object accountobj = OpenAccount(MailAccount);
			string path = string.Empty;

			if (accountobj != null)
			{
				path = (string)accountClass.InvokeMember("GetProperty", System.Reflection.BindingFlags.InvokeMethod, null, accountobj, new object[] { "U_MailBoxPath" });

				int type = (int)accountClass.InvokeMember("GetProperty", System.Reflection.BindingFlags.InvokeMethod, null, accountobj, new object[] { "U_AccountType" });
				// IsIMap stays false when the account cannot be opened, but that case throws below
				// anyway.
				IsIMap = (type == (int)MerakAccountType.atIMAP) || (type == (int)MerakAccountType.atIMAPPOP);
			}

			if (path == null || path == string.Empty)
			{
				root = null;
			}
			else
			{
				if (Path.IsPathRooted(path))
				{
					root = path;
				}
				else
				{
					root = Path.Combine(root, path);
				}
			}

			if (root == null || root == string.Empty)
			{
				throw new MailSrvProviderAccounException(
					string.Format("Can not find mailbox path for account {0} on {1}",
					MailAccount.DisplayName, this.DisplayName));
			}

			return root;
		}

		/// <summary>
		/// Non-IMAP accounts always get the account folder itself, whatever Box is. IMAP accounts
		/// get "inbox" for the inbox; other folders use "~Box" if it exists, create "~Box" for spam
		/// or junk, and otherwise fall back to plain "Box". The chosen directory is created when
		/// missing.
		/// </summary>
		private string getMailAccountBoxFolder(CMailAccount MailAccount, string Box, out bool IsIMap)
		{
			// Null, empty, or "inbox" in any letter case all count as the inbox.
			bool Inbox = string.IsNullOrEmpty(Box) || Box.Equals("inbox", StringComparison.OrdinalIgnoreCase);

			string mailAccountFolder = getMailAccountFolder(MailAccount, out IsIMap);

			if (IsIMap)
			{
				if (Inbox)
				{
					mailAccountFolder = Path.Combine(mailAccountFolder, "inbox");
				}
				else
				{
					string path = Path.Combine(mailAccountFolder, '~' + Box);
					string boxFolder = Path.Combine(mailAccountFolder, Box);

					// Both candidate paths must resolve inside the account folder, so a name such
					// as "..\other" that climbs out of it is rejected before any directory is
					// touched.
					if (!isInsideFolder(mailAccountFolder, path) || !isInsideFolder(mailAccountFolder, boxFolder))
					{
						throw new MailSrvProviderAccounException(
							string.Format("Folder '{0}' is outside the mailbox path for account {1} on {2}",
							Box, MailAccount.DisplayName, this.DisplayName));
					}

					// An existing tilde folder takes precedence over a plain folder of the same
					// name.
					if (Directory.Exists(path))
						return path;

					if (Box.Equals("spam", StringComparison.OrdinalIgnoreCase) || Box.Equals("junk", StringComparison.OrdinalIgnoreCase))
					{
						Directory.CreateDirectory(path);
						return path;
					}

					mailAccountFolder = boxFolder;
				}
			}

			if (!Directory.Exists(mailAccountFolder))
			{
				Directory.CreateDirectory(mailAccountFolder);
			}

			return mailAccountFolder;
		}

		private static bool isInsideFolder(string baseFolder, string path)
		{
			string fullBase = Path.GetFullPath(baseFolder).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) + Path.DirectorySeparatorChar;
			string fullPath = Path.GetFullPath(path);
			return fullPath.StartsWith(fullBase, StringComparison.OrdinalIgnoreCase);
		}

		/// <summary>
		/// A missing folder yields zero messages. Failures on single messages are counted without
		/// stopping the walk, and one exception is raised at the end if any message failed.
		/// </summary>
		protected override void DoBackupMessages(CMailAccount MailAccount, MailBackupWriter Dumper)
		{
			bool IsIMap;

			string root = getMailAccountFolder(MailAccount, out IsIMap);

			int msgCount = 0, errCount = 0;
			if (Directory.Exists(root))
			{
				doBackupMessages(root, null, ref msgCount, ref errCount, MailAccount, Dumper);
			}

			LogMessageCount(msgCount, MailAccount);

			if (errCount > 0)
			{
				throw new MailSrvProviderException(
					Translator.Format("ERR_ACOUNT_HAS_ERROR", MailAccount));
			}
		}

		/// <summary>
		/// Reads lines of the form "name,x,flags", keyed by the lower-cased first field with the
		/// third field parsed as an int. The first line for a name wins, and lines whose flags fail
		/// to parse are skipped silently. Other errors are logged and the entries read so far are
		/// returned; a missing file gives an empty table.
		/// </summary>
		private Hashtable doLoadImapFlags(string path)
		{
			Hashtable imapFlags = new Hashtable();

			path = Path.Combine(path, "imapindex.dat");

			if (File.Exists(path))
			{
				try
				{
					using (StreamReader sr = new StreamReader(path))
					{
						string line;

						while ((line = sr.ReadLine()) != null)
						{
							string[] arr = line.Split(',');
							if (arr.Length >= 3 && !imapFlags.Contains(arr[0].ToLower()))
							{
								try
								{
									imapFlags.Add(arr[0].ToLower(), int.Parse(arr[2]));
								}
								catch (Exception ex)
								{
									if (!(ex is FormatException))
									{
										MailLogger.HandleException(ex, false, true);
									}
								}
							}
						}
					}
				}
				catch (Exception ex)
				{
					MailLogger.HandleException(ex, false, true);
				}
			}

			return imapFlags;
		}

		/// <summary>
		/// Copies the index line by line to a ".new" file, replacing the third field wherever
		/// restored flags exist for that name, then swaps the files. StringDictionary ignores key
		/// case, so names match regardless of case.
		/// </summary>
		private void doSaveImapFlags(string path, StringDictionary flags)
		{
			path = Path.Combine(path, "imapindex.dat");

			// The index names a message by its file name up to the first '-', as the backup
			// reads it; the restored flags are keyed by the whole name.
			StringDictionary indexFlags = new StringDictionary();
			foreach (string key in flags.Keys)
				indexFlags[key.IndexOf('-') > 0 ? key.Substring(0, key.IndexOf('-')) : key] = flags[key];
			flags = indexFlags;

			try
			{
				// Opening the reader throws when the folder has no index; the exception is logged
				// and the folder is left without a rewritten index.
				using (StreamReader sr = new StreamReader(path))
				{
					using (StreamWriter sw = new StreamWriter(path + ".new"))
					{
						string line;

						while ((line = sr.ReadLine()) != null)
						{
							string[] arr = line.Split(',');
							if (arr.Length >= 3)
							{
								string uid = arr[0];
								if (flags.ContainsKey(uid))
								{
									CIMAP4MailMessageFlags mmflags = MailMessage.GetMailMessageFlagsFromString(flags[uid]);

									arr[2] = mailMessageFlagsToInt(mmflags).ToString();
								}
								else
								{
									MailLogger.Debug(string.Format("No message #{0} flags in cache", uid));
								}
							}

							line = string.Join(",", arr);

							sw.WriteLine(line);
						}
					}
				}

				// Swap order: any old backup is removed, the current index becomes ".old", and
				// ".new" takes its place. The finally block then deletes ".old" and any ".new"
				// that a failure left behind.
				if (File.Exists(path + ".old"))
				{
					File.Delete(path + ".old");
				}

				File.Move(path, path + ".old");
				File.Move(path + ".new", path);
			}
			catch (Exception ex)
			{
				MailLogger.HandleException(ex, false, true);
			}
			finally
			{
				if (File.Exists(path + ".old"))
				{
					File.Delete(path + ".old");
				}
				if (File.Exists(path + ".new"))
				{
					File.Delete(path + ".new");
				}

			}

		}

		/// <summary>
		/// Loads the flag index for each directory, backs up its .tmp files and then its .imap
		/// files, and recurses into subfolders. imapPath is null at the account root, a first-level
		/// subfolder uses its own name, and deeper levels join the names, so "~Sent\Old" becomes
		/// the path of a nested folder.
		/// </summary>
		private void doBackupMessages(string root, string imapPath, ref int msgCount, ref int errCount, CMailAccount MailAccount, MailBackupWriter Dumper)
		{
			MailLogger.Debug(string.Format("backup folder '{0}'", root));

			Hashtable imapFlags = doLoadImapFlags(root);

			string[] msgFiles;

			// POP3
			msgFiles = Directory.GetFiles(root, "*.tmp");
			if (msgFiles.Length > 0)
			{
				doBackupMessages(msgFiles, imapPath, imapFlags, ref msgCount, ref errCount, MailAccount, Dumper);
			}

			// IMAP4
			msgFiles = Directory.GetFiles(root, "*.imap");
			if (msgFiles.Length > 0)
			{
				doBackupMessages(msgFiles, imapPath, imapFlags, ref msgCount, ref errCount, MailAccount, Dumper);
			}

			string[] subDirs = Directory.GetDirectories(root);
			foreach (string subDir in subDirs)
			{
				if (imapPath == null)
				{
					doBackupMessages(subDir, Path.GetFileName(subDir), ref msgCount, ref errCount, MailAccount, Dumper);
				}
				else
				{
					doBackupMessages(subDir, Path.Combine(imapPath, Path.GetFileName(subDir)), ref msgCount, ref errCount, MailAccount, Dumper);
				}
			}
		}

		/// <summary>
		/// Maps index bits to flags; bit value 1 is not mapped. For example, 20 = 16 + 4 gives
		/// Answered and Seen. mailMessageFlagsToInt is the inverse for these seven bits.
		/// </summary>
		private CIMAP4MailMessageFlags mailMessageFlagsFromInt(int value)
		{
			CIMAP4MailMessageFlags flags = 0;
			if ((value & 2) != 0)
				flags |= CIMAP4MailMessageFlags.Flagged;
			if ((value & 4) != 0)
				flags |= CIMAP4MailMessageFlags.Seen;
			if ((value & 8) != 0)
				flags |= CIMAP4MailMessageFlags.Draft;
			if ((value & 16) != 0)
				flags |= CIMAP4MailMessageFlags.Answered;
			if ((value & 32) != 0)
				flags |= CIMAP4MailMessageFlags.Deleted;
			if ((value & 64) != 0)
				flags |= CIMAP4MailMessageFlags.MDNSent;
			if ((value & 128) != 0)
				flags |= CIMAP4MailMessageFlags.MDNSentManually;

			return flags;
		}

		private int mailMessageFlagsToInt(CIMAP4MailMessageFlags flags)
		{
			int value = 0;
			if ((flags & CIMAP4MailMessageFlags.Flagged) != 0)
				value |= 2;
			if ((flags & CIMAP4MailMessageFlags.Seen) != 0)
				value |= 4;
			if ((flags & CIMAP4MailMessageFlags.Draft) != 0)
				value |= 8;
			if ((flags & CIMAP4MailMessageFlags.Answered) != 0)
				value |= 16;
			if ((flags & CIMAP4MailMessageFlags.Deleted) != 0)
				value |= 32;
			if ((flags & CIMAP4MailMessageFlags.MDNSent) != 0)
				value |= 64;
			if ((flags & CIMAP4MailMessageFlags.MDNSentManually) != 0)
				value |= 128;

			return value;
		}

		/// <summary>
		/// Each file that still exists is counted before it is read, so msgCount also numbers the
		/// failure messages. A read error logs, increments errCount and moves on to the next file.
		/// </summary>
		private void doBackupMessages(string[] files, string imapPath, Hashtable imapFlags, ref int msgCount, ref int errCount, CMailAccount MailAccount, MailBackupWriter Dumper)
		{
			foreach (string file in files)
			{
				if (File.Exists(file))
				{
					MailSrvProvider.CheckBreak();

					msgCount++;

					try
					{
						using (FileStream fs = new FileStream(file, FileMode.Open, FileAccess.Read))
						{
							string uid = Path.GetFileNameWithoutExtension(file);

							MailMessage mailMessage = new MailMessage(uid);

							// set folder
							if (!string.IsNullOrEmpty(imapPath))
							{
								// Only a leading "~" on the whole path is removed, so "~Sent\Old"
								// becomes "Sent\Old" while any deeper "~" segments are kept.
								if (imapPath[0] == '~')
								{
									mailMessage.SetFolderName(imapPath.Substring(1));
								}
								else
								{
									mailMessage.SetFolderName(imapPath);

								}
							}


							// The index key is the lower-cased name up to its first '-', so
							// "0000A1-00000000.imap" looks up "0000a1". A '-' at position 0 leaves
							// the whole name as the key.
							string key = Path.GetFileNameWithoutExtension(file).ToLower();
							int pos = key.IndexOf('-');
							if (pos > 0)
							{
								key = key.Substring(0, pos);
							}

							if (imapFlags.ContainsKey(key))
							{
								mailMessage.MailMessageFlags = mailMessageFlagsFromInt((int)imapFlags[key]);
							}

							fs.Position = 0;

							ArrayList chars = new ArrayList(256);

							byte b = 0;
							// Reads the first line byte by byte, up to but not including '\n'. If
							// no '\n' is found before the end, b stays non-newline and the whole
							// file is saved from offset 0.
							while (fs.Position < fs.Length && (b = (byte)fs.ReadByte()) != '\n')
							{
								chars.Add(b);
							}
							if (b == '\n')
							{
								byte[] bytes = (byte[])chars.ToArray(typeof(byte));
								// The '\n' itself is never stored, so dropping one more byte
								// removes the character just before it, such as the '\r' of a CRLF
								// line. After stripping leading zeros, a first line "000123"
								// becomes "123". It is treated as a header line only when the uid
								// ends with those digits, and the body is saved from the line
								// after it. Otherwise the whole file is saved from offset 0.
								string line = new string(System.Text.Encoding.ASCII.GetChars(bytes, 0, chars.Count - 1));
								while (line.StartsWith("0"))
								{
									line = line.Substring(1, line.Length - 1);
								}
								if (line == string.Empty ||
									!uid.EndsWith(line))
								{
									// old format or error
									fs.Position = 0;
								}
							}
							else
							{
								fs.Position = 0;
							}

							// Copies from the current position, so a recognized header line is
							// left out of the saved body.
							MemoryStream body = new MemoryStream();
							fs.CopyTo(body);
							mailMessage.BodyPath = Dumper.SaveMailMessageBodyFromStream(MailAccount, body);

							Dumper.DumpMessage(mailMessage);
						}
					}
					catch (Exception ex)
					{
						MailLogger.Debug(ex.ToString());

						LogReadMessageFailed(msgCount, MailAccount);

						++errCount;
					}
				}
			}
		}

		/// <summary>
		/// Reads the whole file as ASCII text so that DoRestoreMessage can compare it with the
		/// backup body as a string.
		/// </summary>
		private string getMessageBody(string fileName)
		{
			using (FileStream fs = new FileStream(fileName, FileMode.Open, FileAccess.Read))
			{
				byte[] data = new byte[fs.Length];

				fs.Read(data, 0, data.Length);
				fs.Close();

				return new string(System.Text.Encoding.ASCII.GetChars(data));
			}
		}

		/// <summary>
		/// The folder defaults to the inbox when the message names none. A message with a UID is
		/// written as UID plus .imap or .tmp, and skipped when an existing file with that name has
		/// an identical body. A message without a UID gets a generated free name, and that name
		/// becomes its UID.
		/// </summary>
		protected override void DoRestoreMessage(CMailAccount mailAccount, MailMessage mailMessage, MailBackupReader mailBackupReader)
		{
			bool imap;
			string folder = mailMessage.GetFolderName("/");
			if (string.IsNullOrEmpty(folder))
			{
				folder = "inbox";
			}

			string mailboxFolder = getMailAccountBoxFolder(mailAccount, folder, out imap);

			string fileName = null;
			if (mailMessage.HasUID)
			{
				fileName = Path.Combine(mailboxFolder, mailMessage.GetValidFileNameUID());

				if (imap)
				{
					fileName += ".imap";
				}
				else
				{
					fileName += ".tmp";
				}

				if (File.Exists(fileName))
				{
					// Check for duplicate message

					string oldBody = getMessageBody(fileName);
					string newBody = mailBackupReader.GetMailMessageBodyAsString(mailMessage);

					if (oldBody == newBody)
					{
						// message already exists, skip it
						mailMessage.LogDuplicateMessage(mailAccount);
						return;
					}
				}
			}
			else
			{
				// The shared counter is advanced until the generated name is free in this folder,
				// so numbering continues across folders and across calls.
				fileName = Path.Combine(mailboxFolder, getMessageFileName(imap));

				while (File.Exists(fileName))
				{
					++m_messageCount;

					fileName = Path.Combine(mailboxFolder, getMessageFileName(imap));
				}

				mailMessage.UID = Path.GetFileNameWithoutExtension(fileName);
			}

			mailBackupReader.SaveMailMessageBodyToFile(mailMessage, fileName);
		}

		/// <summary>
		/// Deletes every imapindex.dat under the account folder. For IMAP accounts it then lists
		/// the server's folders over IMAP, skips "Archive" and everything below it, and rewrites
		/// the flags in each folder's index. Flags are keyed by message file name, as shown by
		/// doSaveImapFlags.
		/// </summary>
		public override void RegisterRestoredMessages(CMailAccount mailAccount, StringDictionary flags)
		{
			bool imap;
			string mailboxFolder = getMailAccountFolder(mailAccount, out imap);

			MailLogger.Debug(
				string.Format("Removing mail account '{0}' IMAP index files from '{1}'",
					mailAccount.DisplayName, mailboxFolder));

			try
			{
				// remove all index file to allow automatic message indexing upon next connect from client
				ixvarel.FileUtils.DeleteAllFileEntiresFromTree(mailboxFolder, "imapindex.dat");
			}
			catch (Exception ex)
			{
				string msg = string.Format("Unable to remove some of mail account '{0}' IMAP index files in '{1}'", mailAccount.DisplayName, mailboxFolder);
				MailLogger.Debug(msg, ex.ToString());
				MailLogger.Info(msg, ex.Message);
			}

			// upate flags
			if (imap)
			{
				TCPmailsrvprovider.IMAP4MailSrvBackupProvider mp =
					(TCPmailsrvprovider.IMAP4MailSrvBackupProvider)CreateIMAPProvider();

				if (mp != null)
				{
					mp.MaxLoginAttempts = 120;
					List<string> folders = mp.loadFolders(mailAccount);
					foreach (string serverBox in folders)
					{
						// Turns the provider's delimiter placeholder into "/", the separator
						// DoRestoreMessage uses for folder names.
						string box = serverBox.Replace("<?FolderDelimiter?>", "/");

						if (box.StartsWith("Archive/", StringComparison.OrdinalIgnoreCase) || string.Compare(box, "Archive", StringComparison.OrdinalIgnoreCase) == 0)
						{
							MailLogger.Debug(
								string.Format("Ignoring archive folder '{0}'...", box));
							continue;
						}

						MailLogger.Debug(
							string.Format("Processing folder '{0}'...", box));

						mp.SelectBox(mailAccount, box);

						// 1. get folder
						mailboxFolder = getMailAccountBoxFolder(mailAccount, box, out imap);
						// getMailAccountBoxFolder creates a missing directory, so doSaveImapFlags
						// then finds no index there and only logs the error.
						doSaveImapFlags(mailboxFolder, flags);
					}
				}
			}
		}

		/// <summary>
		/// Left-pads with '0' until the string reaches len characters. Longer strings are returned
		/// unchanged, never cut.
		/// </summary>
		private string padWithZeros(string s, int len)
		{
			while (s.Length < len)
				s = '0' + s;
			return s;
		}

		/// <summary>
		/// Today's date in yyyyMMdd, then the counter. For counter 26, IMAP gives
		/// "0001A-00000000.imap" after the date and POP3 gives "00000026.tmp". Beyond five hex or
		/// eight decimal digits the names simply grow longer.
		/// </summary>
		private string getMessageFileName(bool isImap)
		{
			string sRet = DateTime.Today.ToString("yyyyMMdd");

			if (isImap)
			{
				sRet += padWithZeros(m_messageCount.ToString("X"), 5) + "-00000000.imap"; //5+8 hex numbers + preffix(8) + extension(4)
			}
			else
			{
				sRet += padWithZeros(m_messageCount.ToString(), 8) + ".tmp"; //8 dec numbers + preffix(8) + extension(4)
			}

			return sRet;
		}

		public override void CloseObjects()
		{
		}

	}
}
