/*
 * Holds the mail migrator's static settings, loaded by the static constructor from Mail.config in
 * the config directory when that file exists. ReadConfig walks the XML. It takes default providers
 * and switches from the Providers element's attributes, and keeps the whole Providers and Accounts
 * elements as raw XML strings. The directory properties fall back from the core MigratorConfig
 * paths to the calling assembly's location. A parse error is logged and leaves the settings read
 * so far in place.
 */
using System;
using System.IO;
using System.Reflection;
using System.Xml;
using ForeignMigratorCore;

namespace MailMsgMigrMng
{
	public class MailMigratorConfig
    {
		private static string m_providerParameters = null;
		private static string m_defaultRestoreProvider = null;
		private static string m_defaultBackupProvider = null;
		private static string m_accounts = null;
		private static bool m_skipBackupMailMessages = false;
        private static bool m_smartRestore = true;

        private const string MailMsgMigratorDirectory = "MailMsgMigrator";
		private static int m_imapSendDelay = 0;
		private static bool m_donotLoadProviders = false;
       

		/// <summary>
		/// Runs on first use of any member; with no Mail.config every field keeps its initializer.
		/// </summary>
		static MailMigratorConfig()
		{
            string MailConfigFilePath = Path.Combine(MailMigratorConfigDirectory, "Mail.config");

            if (File.Exists(MailConfigFilePath))
			{
				using (StreamReader re = new StreamReader(MailConfigFilePath))
				{
					ReadConfig(re.ReadToEnd());
				}
			}
		}

		public static void ReadConfig(string XmlString)
		{
			try
			{

				StringReader re = new StringReader(XmlString);
				XmlTextReader XmlReader = new XmlTextReader(re);
				// Stops the reader from resolving external references, such as a DTD, named in the
				// XML.
				XmlReader.XmlResolver = null;
				string currNode = null;
				bool doNotRead = false;
				// ReadOuterXml already moves the reader to the node after the element it returns.
				// doNotRead makes the next pass examine that node instead of calling Read and
				// skipping it.
				while (doNotRead || XmlReader.Read())
				{
					doNotRead = false;
					
					if (XmlReader.NodeType == XmlNodeType.Element)
					{
						currNode = XmlReader.Name;
						if (currNode == "Providers")
						{
							m_defaultBackupProvider = XmlReader.GetAttribute("backupProvider");
							m_defaultRestoreProvider = XmlReader.GetAttribute("restoreProvider");

							// Empty attributes count as absent, so readers of these properties
							// only need a null check. A later Providers element, or a second
							// ReadConfig call, overwrites both defaults even when their attributes
							// are missing.
							if (m_defaultBackupProvider == string.Empty)
								m_defaultBackupProvider = null;
							if (m_defaultRestoreProvider == string.Empty)
								m_defaultRestoreProvider = null;

							string tmp = XmlReader.GetAttribute("SkipMailMsgBackup");
							// An absent attribute keeps the current value. A value that bool.Parse
							// or int.Parse rejects throws and jumps to the catch, ending the whole
							// read.
							if (tmp != null && tmp != string.Empty)
								m_skipBackupMailMessages = bool.Parse(tmp);

                            tmp = XmlReader.GetAttribute("SmartRestore");
                            if (tmp != null && tmp != string.Empty)
                                m_smartRestore = bool.Parse(tmp);

							tmp = XmlReader.GetAttribute("ImapSendDelay");
							if (tmp != null && tmp != string.Empty)
								m_imapSendDelay = int.Parse(tmp);

							m_providerParameters = XmlReader.ReadOuterXml();
							doNotRead = true;
						}
						if (currNode == "Accounts")
						{
							string fromFile = XmlReader.GetAttribute("fromFile");

							// When fromFile names an existing file, the accounts XML comes from
							// that file and the reader moves on into the element's children.
							// Otherwise the Accounts element itself is kept.
							if (fromFile != null && fromFile != string.Empty && File.Exists(fromFile))
							{
								using (StreamReader accountsReader = new StreamReader(fromFile))
								{
									m_accounts = accountsReader.ReadToEnd();
								}
							}
							else
							{
								m_accounts = XmlReader.ReadOuterXml();
								doNotRead = true;
							}
						}
					}
					else
					{
						if (XmlReader.NodeType == XmlNodeType.EndElement)
							currNode = null;
					}
				}
			}
			catch (Exception e)
			{
				MailLogger.HandleException(e, false, true);
			}
		}
		
		public static string MailMigratorConfigDirectory
		{
			get
			{
				// Prefers PlatformsDirectory, then ServiceDirectory, each with the MailMsgMigrator
				// subfolder. Failing both, it uses the folder of whichever assembly called this
				// getter.
				if (MigratorConfig.PlatformsDirectory != null)
				{
					return Path.Combine(MigratorConfig.PlatformsDirectory, MailMigratorConfig.MailMsgMigratorDirectory);
				}
				else if (MigratorConfig.ServiceDirectory != null)
				{
					return Path.Combine(MigratorConfig.ServiceDirectory, MailMigratorConfig.MailMsgMigratorDirectory);
				}
				else
                    return Path.GetDirectoryName(Assembly.GetCallingAssembly().Location);
			}
		}

		/// <summary>
		/// Uses the work directory when one is set, otherwise the config directory.
		/// </summary>
		public static string PMMDirectory
		{
			get
			{
				if (MigratorConfig.WorkDirectory != null)
					return MigratorConfig.WorkDirectory;

				return MailMigratorConfigDirectory;
			}
		}

		public static string MailMigratorLocaleDirectory
		{
			get
			{
				string res = MigratorConfig.LocaleDirectory;
				// Without a configured locale directory, uses a locale folder beside the calling
				// assembly.
				if (res == null)
					res = Path.Combine(Path.GetDirectoryName(Assembly.GetCallingAssembly().Location), "locale");
				
				return res;
			}
		}

		public static bool DoNotLoadProviders
		{
			get
			{
				return m_donotLoadProviders;
			}
			set
			{
				m_donotLoadProviders = value;
			}
		}

		public static string ProviderParameters
		{
			get
			{
				return m_providerParameters;
			}
		}

		public static string DefaultBackupProvider
		{
			get
			{
				return m_defaultBackupProvider;
			}
		}

		public static string DefaultRestoreProvider
		{
			get
			{
				return m_defaultRestoreProvider;
			}
		}

		public static string Accounts
		{
			get
			{
				return m_accounts;
			}
		}

		public static bool SkipBackupMailMessages
		{
			get
			{
				return m_skipBackupMailMessages;
			}
			set
			{
				m_skipBackupMailMessages = value;
			}
		}
        public static bool SmartRestore
        {
            get
            {
                return m_smartRestore;
            }
        }

		/// <summary>
		/// Negative values read as 0, so a configured -5 means no delay.
		/// </summary>
		public static int ImapSendDelay
		{
			get
			{
				return m_imapSendDelay < 0 ? 0 : m_imapSendDelay;
			}
		}
	}
}
