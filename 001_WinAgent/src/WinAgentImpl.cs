/*
 * Windows-side agent that reports detected platforms and OS details as XML, holds a single session
 * key, and forwards migration calls to a platform agent. InitializeInternalAgent stores that agent
 * in the current AppDomain under "MigrationAgent". The next forwarded call (Initialize,
 * PrepareDump, PlatformID and the like) moves it into m_agent and clears the slot, so
 * InitializeInternalAgent must run first. Failures pass through handleException, which rethrows
 * them as MigratorException. Log text is read back from the two in-memory writers that Init
 * registers.
 */
namespace WinAgent
{
	using System;
	using System.Collections;
	using System.Collections.Generic;
	using System.IO;
	using System.Management;
	using System.Reflection;
	using System.Text;
	using System.Xml;

	using ForeignMigratorCore.Logger;
	using ForeignMigratorCore;
	using ixvarel;

	public sealed class WinAgentImpl : BaseAgent, IAgent
	{
		/// <summary>
		/// Static, so one session key is shared by every instance; Guid.Empty means no session is
		/// open.
		/// </summary>
		static Guid m_sesionKey = Guid.Empty;

		private IAgent m_agent;
		private Hashtable m_allPlatfomsConfig;

		public WinAgentImpl()
		{
			// The work directory is set to the assembly's folder before AssemblyLoader.Init runs.
			MigratorConfig.WorkDirectory = Path.GetDirectoryName(GetType().Assembly.Location);

			Logger.Debug(string.Format("WinAgentImpl.WinAgentImpl() WorkDirectory='{0}'", MigratorConfig.WorkDirectory));

			AssemblyLoader.Init();
		}

		~WinAgentImpl()
		{
			Logger.Debug("WinAgentImpl.~WinAgentImpl()");
		}
		
		private void checkAgentDeployed()
		{
			// Takes a newly deployed agent and empties the slot, so each InitializeInternalAgent
			// call replaces m_agent on the next forwarded call. With an empty slot the previous
			// m_agent stays in use, and it throws only if no agent was ever deployed.
			IAgent deployedAgent = AppDomain.CurrentDomain.GetData("MigrationAgent") as IAgent;
			if (deployedAgent != null)
			{
				m_agent = deployedAgent;
				AppDomain.CurrentDomain.SetData("MigrationAgent", null);
			}

			if (m_agent == null)
				throw new InvalidOperationException("Agent is not deployed");
		}

		public static void Init()
		{
			// These writer names must match the ones ExtractLogText passes to
			// ExtractFromMemoryLogWriter.
			AbstractLogWriter logWriter = new TraceMemoryLogWriter("MemoryTrace");
			Logger.AddLogWriter(logWriter);
			logWriter = new AdminMemoryLogWriter("MemoryAdmin");
			Logger.AddLogWriter(logWriter);

			Logger.Debug("WinAgentImpl.Init()");
		}

		public static void DeInit()
		{
			Logger.Debug("WinAgentImpl.DeInit()");
		}

		private static string BitOS()
		{
			bool x64 = false;
			// A failed WMI query is swallowed, so the machine is then reported as "32bit".
			try
			{
				x64 = Is64BitOS(".", null, null, null);
			}
			catch (Exception)
			{
			}

			return x64 ? "64bit" : "32bit";
		}

		public static bool Is64BitOS(string machineName, string domain, string userName, string password)
		{
			ConnectionOptions conOp = null;
			// Credentials are supplied only when a user name is given, authenticating through NTLM
			// against the given domain; otherwise the current identity connects.
			if (!string.IsNullOrEmpty(userName))
			{
				conOp = new ConnectionOptions();
				conOp.Username = userName;
				conOp.Password = password;
				conOp.Authority = "NTLMDOMAIN:" + domain;
			}

			ManagementScope manscope = new ManagementScope(@"\\" +
			(string.IsNullOrEmpty(machineName) ? "." : machineName) +
			@"\root\cimv2", conOp);
			manscope.Connect();
		   
			ObjectQuery queryOS = new ObjectQuery("SELECT AddressWidth FROM Win32_Processor");
			ManagementObjectSearcher searcherOS = new ManagementObjectSearcher(manscope, queryOS);
			ManagementObjectCollection result = searcherOS.Get();
			// Returns true as soon as any processor reports an AddressWidth of 64, and false when
			// none does or the query returns no rows.
			foreach (ManagementObject o in result)
			{
				if (o["AddressWidth"].ToString() == "64")
				{
					return true;
				}
			}
			return false;
		}

		public override string GetHostInfo()
		{
			// do/while(false) runs the body exactly once; the return after the loop is reached
			// only if handleException returns without throwing.
			do
			{
				try
				{
					List<IMigratorPlatform> detectedPlatforms = new List<IMigratorPlatform>();
					foreach (IMigratorPlatform platform in MigratorPlatformsManager.GetMigratorPlatforms())
					{
						try
						{
							// A platform whose detection throws is logged and treated as not
							// detected, so one faulty platform does not stop the report.
							if (platform.PlatformDetected)
								detectedPlatforms.Add(platform);
						}
						catch (Exception ex)
						{
							Logger.IgnoreError(ex);
						}
					}

					// The declaration is written by hand and suppressed in the writer; a writer
					// over a StringBuilder would otherwise declare UTF-16.
					StringBuilder xml = new StringBuilder("<?xml version=\"1.0\" encoding=\"UTF-8\"?>");
					XmlWriterSettings settings = new XmlWriterSettings();
					settings.Encoding = Encoding.UTF8;
					settings.Indent = true;
					settings.OmitXmlDeclaration = true;
					using (XmlWriter writer = XmlWriter.Create(xml, settings))
					{
						writer.WriteStartDocument();
						{
							writer.WriteStartElement("scout-result");
							{
								foreach (IMigratorPlatform platform in detectedPlatforms)
								{
									// Deprecated Plesk platforms are left out of the panel list,
									// but they stay in detectedPlatforms for the Plesk version
									// lookup below.
									if (!(platform is IDeprecatedPleskMigratorPlatform))
									{
										writer.WriteStartElement("detected-panel");
										{
											writer.WriteAttributeString("agent", platform.PlatformID);
											writer.WriteAttributeString("name", platform.PlatformName);
										}
										writer.WriteEndElement();
									}
								}

								writer.WriteStartElement("os-info");
								{
									writer.WriteAttributeString("os", System.Environment.OSVersion.ToString() + " " + WinAgentImpl.BitOS());

									// Uses the first detected platform that is a Plesk migration
									// platform; the package-installed element appears only if one
									// exists.
									IPleskMigrationPlatform plesk = detectedPlatforms.Find((p) => { return p is IPleskMigrationPlatform; }) as IPleskMigrationPlatform;
									if (plesk != null)
									{
										writer.WriteStartElement("package-installed");
										writer.WriteAttributeString("version", plesk.PleskVersion.ToString());
										writer.WriteAttributeString("name", "plesk");
											writer.WriteEndElement();
									}
								}
								writer.WriteEndElement();

								writer.WriteStartElement("remote-fs");
									writer.WriteEndElement();
							}
							writer.WriteEndElement();
						}
						writer.WriteEndDocument();
					}
					return xml.ToString();
				}
				catch (Exception ex)
				{
					handleException(ex, true, true);
				}
			} while (false);

			return null;
		}

		public override bool CheckConnection()
		{
			return true;
		}

		public override void InitializeScout(MigrationParameters scoutConfig)
		{
			base.InitializeScout(scoutConfig);

			// Each value is overwritten only when the scout configuration carries it, so earlier
			// settings otherwise remain.
			if (scoutConfig.IsAllPlatformsConfigExists)
				m_allPlatfomsConfig = scoutConfig.AllPlatformsConfig;

			if (scoutConfig.IsSessionKeyExists)
				m_sesionKey = scoutConfig.SessionKey;
		}

		public override IAgent SelectAgent(string platformID)
		{
			throw new NotSupportedException();
		}

		public override void InitializeInternalAgent(string platformId)
		{
			try
			{
				AppDomain.CurrentDomain.SetData("MigrationAgent", getPlatformAgent(platformId));
			}
			catch (Exception ex)
			{
				handleException(ex, true, true);
			}
		}

		public override LogData[] ExtractLogText(LogCategory category)
		{
			LogData[] list = null;
			// Categories other than Trace and Admin return null, not an empty array.
			if (category == LogCategory.Trace)
				list = ExtractFromMemoryLogWriter("MemoryTrace");
			else if (category == LogCategory.Admin)
				list = ExtractFromMemoryLogWriter("MemoryAdmin");

			return list;
		}

		public override void OpenSession(Guid sessionKey)
		{
			// The first key opens the session, and reopening with the same key succeeds. A
			// different key is rejected until EndSession clears the stored key.
			if (m_sesionKey == Guid.Empty)
			{
				Logger.Debug(WALocalization.GetString("MSG_OPEN_SESSION_KEY", sessionKey));
				m_sesionKey = sessionKey;
			}
			else if (m_sesionKey != sessionKey)
				throw new WinAgentAlreadyUsedException();
		}

		public override void EndSession(Guid sessionKey)
		{
			Logger.Debug(WALocalization.GetString("MSG_CLOSE_SESSION_KEY", sessionKey));
			// The stored key is cleared whatever key is passed in.
			m_sesionKey = Guid.Empty;
		}

		public override void RemoveDumpStorage(DumpDescription dumpDesc)
		{
			FileUtils.RemoveDirectory(dumpDesc.m_RemoteNativeDumpDirectory, true);
			Logger.Debug(String.Format("{0} removed",dumpDesc.m_RemoteNativeDumpDirectory));
		}

		public bool Initialize(MigrationParameters param)
		{
			bool ret = false;
			do
			{
				try
				{
					checkAgentDeployed();
					ret = m_agent.Initialize(param);
				}
				catch (FileNotFoundException ex)
				{
					ex.Data.Add("resolution", WALocalization.GetString("RES_TRY_TO_REINSTALL_PMA"));
					handleException(ex, true, true);
				}
				catch (TargetInvocationException ex)
				{
					// Unwraps nested reflection wrappers down to the first exception that is not a
					// TargetInvocationException. A FileNotFoundException found there gets the same
					// reinstall hint as one thrown directly.
					Exception innerException = ex;
					do
					{
						innerException = innerException.InnerException;
					} while (innerException is TargetInvocationException);

					if (innerException == null)
						handleException(ex, true, true);
					else
					{
						if (innerException is FileNotFoundException)
							innerException.Data.Add("resolution", WALocalization.GetString("RES_TRY_TO_REINSTALL_PMA"));

						handleException(innerException, true, true);
					}
				}
				catch (Exception ex)
				{
					handleException(ex, true, true);
				}
			} while (false);

			return ret;
		}

		public DumpDescription PrepareDump(DumpDescription dumpDesc, string accountsInfo)
		{
			DumpDescription dump = null;
			do
			{
				try
				{
					checkAgentDeployed();

					// The target directory is set on dumpDesc before the platform agent sees it,
					// and the file list is taken from the directory of the dump it returns.
					setDumpDirectory(dumpDesc);
					dump = m_agent.PrepareDump(dumpDesc, accountsInfo);

					registerDumpFiles(dump);
				}
				catch (Exception ex)
				{
					handleException(ex, true, true);
				}
			} while (false);

			return dump;
		}

		public string PlatformID
		{
			get
			{
				do
				{
					try
					{
						checkAgentDeployed();
						return m_agent.PlatformID;
					}
					catch (Exception ex)
					{
						handleException(ex, true, true);
						return null;
					}
				} while (false);
			}
		}

		public Version AgentVersion
		{
			get
			{
				do
				{
					try
					{
						checkAgentDeployed();
						return m_agent.AgentVersion;
					}
					catch (Exception ex)
					{
						handleException(ex, true, true);
						return null;
					}
				} while (false);
			}
		}

		public DumpDescription InitializeDump(DumpDescription dumpDesc)
		{
			do
			{
				try
				{
					checkAgentDeployed();

					return m_agent.InitializeDump(dumpDesc);
				}
				catch (Exception ex)
				{
					handleException(ex, true, true);
					return null;
				}
			} while (false);
		}

		public string GetQuickInfoXml()
		{
			do
			{
				try
				{
					checkAgentDeployed();
					return m_agent.GetQuickInfoXml();
				}
				catch (Exception ex)
				{
					handleException(ex, true, true);
				}
			} while (false);

			return null;
		}

		public AgentStatus Status
		{
			get
			{
				try
				{
					checkAgentDeployed();
				}
				catch (Exception ex)
				{
					handleException(ex, true, true);
				}

				// Reads the status after the deployment check; handleException is asked to rethrow
				// on failure.
				return m_agent.Status;
			}
		}

		public string GetIPAddressesXml(string selectedAccounts)
		{
			do
			{
				try
				{
					checkAgentDeployed();
					return m_agent.GetIPAddressesXml(selectedAccounts);
				}
				catch (Exception ex)
				{
					handleException(ex, true, true);
				}
			} while (false);

			return null;
		}

		public override object InitializeLifetimeService()
		{
			// Returning null gives the remoting lease no expiry, so the object lives as long as
			// its AppDomain.
			return null;
		}

		private LogData[] ExtractFromMemoryLogWriter(string memoryLogName)
		{
			MemoryLogWriter memoryWriter = (MemoryLogWriter)Logger.GetLogWriter(memoryLogName);
			if (memoryWriter != null)
				return memoryWriter.ExtractAll();
			else
				return new LogData[0];
		}
		
		private void setDumpDirectory(DumpDescription dumpDesc)
		{
			dumpDesc.m_RemoteNativeDumpDirectory = getUniqueDumpDirectory(MigratorConfig.DumpTempDir);
			Logger.Debug("Dump directory", dumpDesc.m_RemoteNativeDumpDirectory);
		}

		private string getUniqueDumpDirectory(string dumpDirectory)
		{
			// Names are an hour stamp plus "[n]". With "<stamp>[1]" and "<stamp>[3]" present, the
			// loop finds 3 and the new name ends in "[4]"; with no match it ends in "[1]". If the
			// dump folder does not exist, no number is appended.
			StringBuilder baseName = new StringBuilder(DateTime.Now.ToString("yyyy_MM_dd_HH"));
			if (Directory.Exists(dumpDirectory))
			{
				DirectoryInfo dir = new DirectoryInfo(dumpDirectory);
				DirectoryInfo[] dirs = dir.GetDirectories(baseName.ToString() + "*");
				int dumpNumber = 0;
				foreach (DirectoryInfo dirInfo in dirs)
				{
					string name = dirInfo.Name;
					int leftBracket = name.IndexOf('[');
					int rightBracket = name.IndexOf(']');
					try
					{
						// A name without brackets gives Substring a negative length; the exception
						// is logged and that folder is skipped.
						int curDumpNumber = int.Parse(name.Substring(leftBracket + 1, rightBracket - leftBracket - 1));
						if (dumpNumber < curDumpNumber)
							dumpNumber = curDumpNumber;
					}
					catch (Exception ex)
					{
						Logger.IgnoreError(ex);
					}
				}

				baseName.AppendFormat("[{0}]", dumpNumber + 1);
			}

			return Path.Combine(dumpDirectory, baseName.ToString());
		}

		protected override Guid getSessionKey()
		{
			return m_sesionKey;
		}

		private void handleException(Exception ex, bool throwFurther, bool writeLog)
		{
			try
			{
				// MigratorException passes through unchanged; any other exception
				// Msc.HandleException throws is wrapped with its full text.
				Msc.HandleException(ex, throwFurther, writeLog);
			}
			catch (Exception coreEx)
			{
				if (coreEx is MigratorException)
					throw;
				throw new MigratorException(coreEx.ToString());
			}
		}

		private static void registerDumpFiles(DumpDescription dumpDesc)
		{
			List<string> fileList = new List<string>();
			// Every file under the dump directory, in subfolders too, is recorded relative to that
			// directory.
			foreach (string fileName in Directory.GetFiles(dumpDesc.m_RemoteNativeDumpDirectory, "*.*", SearchOption.AllDirectories))
				fileList.Add(ixvarel.FileUtils.ReletivePath(dumpDesc.m_RemoteNativeDumpDirectory, fileName));
			dumpDesc.RemoteFileList = fileList;
		}
	}
}
