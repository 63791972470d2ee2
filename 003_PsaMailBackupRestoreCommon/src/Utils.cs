/*
 * Helpers shared by the mail backup and restore tools. ConvertAccountInfo reshapes account XML,
 * and ReadXmlFromConsole collects one XML document from standard input. The Plesk methods read the
 * mail provider from the registry and pass its identifier and parameters to MailMigratorMng.
 * LoadConfig loads configuration and mail providers. InitLoggers registers a ProgressLogger, which
 * calls back into the Report methods, plus three file writers under LogDirectory, so LogDirectory
 * must be set before it runs. All progress output goes through report to raw UTF-8 standard
 * output.
 */
using System;
using System.Text;
using System.Xml;
using System.IO;
using Microsoft.Win32;

using ForeignMigratorCore;
using ForeignMigratorCore.Logger;

using PsaFactory;

using ForeignMigratorEngineCore.Configuration;

using MailMsgMigrMng;

namespace PsaMailBackupRestoreCommon
{
	public class Utils
	{
		/// <summary>
		/// Section name passed to ConfigurationSettings.GetConfig in LoadConfig.
		/// </summary>
		private const string c_platformConfigSection = "Platforms";
		/// <summary>
		/// When true, report ends each item with a "." line, and consoleWriteUT8 doubles any lone
		/// "." line to "..", so a single dot only ever marks the end of an item.
		/// </summary>
		public static bool m_FormatOutput = false;
			
		// Converts XML from "psamail_user_info" to "ACCOUNTS" format
		// corresponding with local account format (TAccount).
		public static string ConvertAccountInfo(string accountInfo)
		{
			if (accountInfo == null) 
				throw new ArgumentNullException("accountInfo");
			StringReader readerString = new StringReader(accountInfo);
			XmlTextReader readerXml = new XmlTextReader(readerString);
			// A null resolver keeps the reader from fetching external resources named in the
			// input.
			readerXml.XmlResolver = null;

			StringWriter writerStr = new StringWriter();
			XmlTextWriter writerXml = new XmlTextWriter(writerStr);

			writerXml.WriteStartDocument();
			writerXml.WriteStartElement("Accounts");

			string sDomain = null;
			string sStoredName = null;

			// Elements outside an Accounts element are ignored.
			bool accountsElemFounded = false;
			while (readerXml.Read())
			{
				if (readerXml.NodeType == XmlNodeType.Element)
				{
					if (accountsElemFounded)
					{
						// A Domain sets the context for the Account elements that follow it. For
						// example, <Accounts><Domain Name="a.com" StoredName="s"><Account Name="u"
						// Pwd="p"/></Domain></Accounts> becomes <Accounts><Account Name="u"
						// Pwd="p" Domain="a.com" StoredDomain="s"/></Accounts>.
						if (readerXml.Name == "Domain")
						{
							sDomain = readerXml.GetAttribute("Name");
							sStoredName = readerXml.GetAttribute("StoredName");
						}
						else if (readerXml.Name == "Account" && sDomain != null)
						{
							writerXml.WriteStartElement("Account");
							writerXml.WriteAttributeString("Name", readerXml.GetAttribute("Name"));
							writerXml.WriteAttributeString("Pwd", readerXml.GetAttribute("Pwd"));
							writerXml.WriteAttributeString("Domain", sDomain);
							if (sStoredName != null)
							    writerXml.WriteAttributeString("StoredDomain", sStoredName);
							
							writerXml.WriteEndElement();
						}
					}
					else if (readerXml.Name == "Accounts")
						accountsElemFounded = true;

				}
				else if (readerXml.NodeType == XmlNodeType.EndElement)
				{
					// A self-closing Domain raises no EndElement, so its values stay in effect
					// until another Domain element or a Domain end tag.
					if (readerXml.Name == "Domain")
					{
						sDomain = null;
						sStoredName = null;
					}
					if (readerXml.Name == "Accounts")
						accountsElemFounded = false;
				}
			}
			
			// Closes the Accounts root, so the output always has an Accounts root even when the
			// input has none.
			writerXml.WriteEndElement();
			writerXml.WriteEndDocument();
			writerXml.Flush();
			writerXml.Close();

			return writerStr.ToString();
		}
		
		/// <summary>
		/// Appends trimmed console lines without separators and reparses the whole buffer after
		/// each line. Reading stops once the last element or end tag matches the first element's
		/// name. For example, "&lt;A&gt;" then "&lt;B/&gt;" then "&lt;/A&gt;" completes on the
		/// third line. A lone "&lt;A/&gt;" completes at once.
		/// </summary>
		public static string ReadXmlFromConsole()
		{
			string inS = String.Empty;
			bool documentCompleted = false;
			while (!documentCompleted)
			{
				string str = Console.ReadLine().Trim();
				inS += str;
				try
				{
					StringReader readerString = new StringReader(inS);
					XmlTextReader readerXml = new XmlTextReader(readerString);
					readerXml.XmlResolver = null;
					string firstTag = null;
					string lastTag = null;

					while (readerXml.Read())
					{
						if (readerXml.NodeType == XmlNodeType.Element)
						{
							if (firstTag == null)
							    firstTag = readerXml.Name;
							
							lastTag = readerXml.Name;
						}
						if (readerXml.NodeType == XmlNodeType.EndElement )						
						    lastTag = readerXml.Name;						
					}
					documentCompleted = (firstTag != null && firstTag == lastTag);
				}
				catch(Exception exc)
				{
					// An unfinished document makes the reader throw at the end of the buffer; the
					// error is logged and reading continues.
					MailLogger.IgnoreError(exc);
				}
			}
			
			return inS;
		}

		/// <summary>
		/// Takes the lowercased file name of the provider DLL from the registry and maps its prefix
		/// to a provider id. For example, "C:\x\SmarterMailProv.dll" gives "smartermailprov.dll",
		/// then "SmarterMail". Returns an empty string if the key or value is missing or the prefix
		/// is unknown.
		/// </summary>
		public static string GetMailProviderInfoFromPlesk()
		{
			string ProviderIdString = string.Empty;
			using (RegistryKey rkey = Registry.LocalMachine.OpenSubKey(@"SOFTWARE\PLESK\PSA Config\Config"))
			{
				if (rkey != null)
				{
					string MailProviderDll = rkey.GetValue("MAIL_PROVIDERW_DLL") as string;
					if (MailProviderDll != null)
					{
						MailProviderDll = Path.GetFileName(MailProviderDll).ToLower();
						MailLogger.Debug("Plesk MAIL_PROVIDERW_DLL = " + MailProviderDll);
						if (MailProviderDll.StartsWith("mailenable"))
							ProviderIdString = "MailEnable";
						else if (MailProviderDll.StartsWith("smartermail"))
							ProviderIdString = "SmarterMail";
						else if (MailProviderDll.StartsWith("merak"))
							ProviderIdString = "MerakMailServer";
						else if (MailProviderDll.StartsWith("mdaemon"))
							ProviderIdString = "MDaemon";
						else if (MailProviderDll.StartsWith("hmail"))
						{
							// The choice depends on which providers MailSrvProvider has loaded,
							// for example through LoadConfig. hMail3 is used if it is available;
							// otherwise the result is hMail4.
							if (MailSrvProvider.GetProvider("hMail3", true) != null)
								return "hMail3";
							else
								return "hMail4";
						}
						else if (MailProviderDll.StartsWith("cgpprov"))
							ProviderIdString = "Communigate Pro";
						else
							MailLogger.Error("Unknown Plesk mail provider", MailProviderDll);
					}
					else
						MailLogger.Error("Can not get Plesk MAIL_PROVIDERW_DLL value");
				}
			}
			return ProviderIdString;
		}


		public static void SetMailProviderInfoFromPlesk(string ProviderIdString)
		{
			MailLogger.Info(string.Format("Select mail provider '{0}' from Plesk", ProviderIdString));
			string[] Names = null;
			string[] values = null;

			// Only hMail4 gets parameters; for all other providers, null arrays are passed.
			if (ProviderIdString == "hMail4")
				LoadHMail4ProviderParams(out Names, out values);

			MailMigratorMng.SetMailProviderParameters(ProviderIdString, Names, values);
		}

		private static void LoadHMail4ProviderParams(out string[] names, out string[] values)
		{
			names = null;
			values = null;
			Logger.Debug("Load provider information from Plesk");
			// If the stored password is null or empty, both arrays stay null. Otherwise the login
			// name is fixed to "Administrator".
			string hmailPassword = Psafactory.psa.db.getParam("hmail_password");
			if (!String.IsNullOrEmpty(hmailPassword))
			{
				names  = new string[] { "LoginName", "LoginPassword" };
				values = new string[] { "Administrator", hmailPassword };
			}
		}


		public static void LoadConfig()
		{
			// Order matters: the Platforms section is read first, then the mail migrator config,
			// then provider assemblies from the application base directory.
			System.Configuration.ConfigurationSettings.GetConfig(c_platformConfigSection);
			MailMigratorConfig.ReadConfig(PlatformsConfig.GetConfig("{10FB3A3D-BBCC-4270-9B67-28024D279180}"));
			MailSrvProvider.LoadMailProviders(AppDomain.CurrentDomain.BaseDirectory, true);
		}

		private static string m_logDirecrory;
		public static string LogDirectory
		{
			set { m_logDirecrory = value; }
			// With no value set, the path is computed from MigratorConfig.WorkDirectory on every
			// read.
			get
			{
				if (m_logDirecrory != null)
					return m_logDirecrory;
				
				return Path.Combine(MigratorConfig.WorkDirectory, "logs");
			}
		}
		
		public static void InitLoggers()
		{
			// Any exception stops the remaining setup silently. Writers added before the failure
			// stay registered.
			try
			{
				AbstractLogWriter log = new ProgressLogger("Progress"); //just for output progress in standard out
				Logger.AddLogWriter(log);

				string LogDir = Utils.LogDirectory;
				if(!Directory.Exists(LogDir))
					Directory.CreateDirectory(LogDir);

				string logPATH = Path.Combine(LogDir, "PSAMail.tech.log");
				// Renames any existing file so that each run starts a fresh log.
				savePreviousLogToAnotherFile(logPATH); //force creating new log file (not appending to old one)
				log = new TraceFileLogWriter("FileTrace",logPATH);
				Logger.AddLogWriter(log);

				logPATH = Path.Combine(LogDir, "PSAMail.tech.xml");
				savePreviousLogToAnotherFile(logPATH); //force creating new log file (not appending to old one)
				log = new TraceXmlFileLogWriter("XmlFileTrace",logPATH);
				Logger.AddLogWriter(log);

				logPATH = Path.Combine(LogDir, "PSAMail.log");
				savePreviousLogToAnotherFile(logPATH); //force creating new log file (not appending to old one)
				log = new AdminFileLogWriter("FileAdmin", logPATH);
				Logger.AddLogWriter(log);
			}
			catch(Exception)
			{
				//ignore
			}
		}
		
		/// <summary>
		/// Renames an existing log to "&lt;name&gt;_&lt;creation hour&gt;[n]&lt;ext&gt;", where n
		/// is one more than the highest bracket number among files with that prefix. For example,
		/// if PSAMail_..._HH[1].log and [2].log exist, the log becomes [3].log.
		/// </summary>
		private static void savePreviousLogToAnotherFile(string logPath)
		{
			if(File.Exists(logPath))
			{
				FileInfo fi = new FileInfo(logPath);
				StringBuilder logPrefix = new StringBuilder(Path.GetFileNameWithoutExtension(logPath));
				 
				logPrefix.Append('_');
				logPrefix.Append(fi.CreationTime.ToString("yyyy_MM_dd_HH"));
				// The prefix ignores the extension, so PSAMail.tech.log and PSAMail.tech.xml share
				// one counter: if the .log takes [1], the .xml takes [2].
				string[] names = Directory.GetFiles(Path.GetDirectoryName(logPath), logPrefix + "*");

				int  openPos, closePos, val;
				int maxLogCounter = 0;
				string name;
				foreach(string path in names)
				{
					name = Path.GetFileName(path);
					openPos = name.IndexOf('[');
					closePos = name.IndexOf(']');
					try
					{
						// Uses the text between the first '[' and the first ']'. Names without
						// brackets throw here and are skipped.
						val = int.Parse(name.Substring(openPos+1, closePos-openPos-1));
						if (maxLogCounter < val)
							maxLogCounter = val;
					}
					catch
					{
						//ignore bad logs
					}
				}
				logPrefix = new StringBuilder(Path.Combine(Path.GetDirectoryName(logPath), logPrefix.ToString()));
				logPrefix.AppendFormat("[{0}]",maxLogCounter + 1);
				logPrefix.Append(fi.Extension);

				fi.MoveTo(logPrefix.ToString());
			}
		}

		//for output progress
		private static void consoleWriteUT8(string str)
		{
			try
			{
				UTF8Encoding encoding = new UTF8Encoding();
				using (Stream outStream = Console.OpenStandardOutput())
				{
					string[] sa = str.Split(new char[] { '\n', '\r' });
					byte[] outBytes;
					foreach (string ls in sa)
					{
						if (m_FormatOutput && ls == ".")
							outBytes = encoding.GetBytes("..\n");
						else
							outBytes = encoding.GetBytes(ls + '\n');
						outStream.Write(outBytes, 0, outBytes.Length);
					}
				}
			}
			catch
			{
				//ignore
			}
		}
		
		public static void StartTast(string name)
		{
			// Prints "TaskStart:name"; the prefix is the enum member name.
			report(ProgressTypes.TaskStart, name, null);
		}

		public static void EndTast(string name)
		{
			report(ProgressTypes.TaskEnd, name, null);
		}

		public static void ReportError(string name, string Details)
		{
			report(ProgressTypes.Error, name, Details);
		}
		
		public static void ReportLogError(string name, string Details)
		{
			report(ProgressTypes.LogError, name, Details);
		}
		
		public static void ReportWarning(string name, string Details)
		{
			report(ProgressTypes.Warning, name, Details);
		}
		
		public static void ReportStep(string name, string Details)
		{
			report(ProgressTypes.Step, name, Details);
		}
		public static void ReportNone(string name)
		{
			// Prints the name alone, with no type prefix.
			report(ProgressTypes.None, name, null);
		}		

		/// <summary>
		/// For example, ReportStep("Copy", "3 of 5") with m_FormatOutput set prints "Step:Copy", "3
		/// of 5", then ".".
		/// </summary>
		private static void report(ProgressTypes progressType, string name, string Details)
		{
			if (progressType == ProgressTypes.None)
				consoleWriteUT8(name);
			else
				consoleWriteUT8(string.Format("{0}:{1}", progressType, name));
			if (Details != null)
				consoleWriteUT8(Details);
			if (Utils.m_FormatOutput) // Format output data
				Console.WriteLine("."); //terminate item				
		}
	}
}
