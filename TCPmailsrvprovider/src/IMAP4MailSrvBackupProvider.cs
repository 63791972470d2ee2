using System;
using System.Collections.Generic;
using System.IO;
using System.Net.Sockets;
using System.Threading;
using MailKit;
using MailKit.Net.Imap;
using MailKit.Security;
using MailMsgMigrMng;
using MimeKit;

namespace TCPmailsrvprovider
{
	/// <summary>
	/// The migrator's IMAP4 provider: backs up an account's messages from every folder with their
	/// flags, restores them into the folders they came from (created where missing), and checks an
	/// account by logging in. It logs in with the account's full address and password, over plain
	/// IMAP to Address:Port (parameters Address, Port, Timeout in seconds). One connection is kept
	/// for the account in use; CloseObjects ends it.
	/// </summary>
	public class IMAP4MailSrvBackupProvider : MailSrvProvider
	{
		private ImapClient m_client;
		private CMailAccount m_clientAccount;
		private int m_maxLoginAttempts = 1;

		public IMAP4MailSrvBackupProvider()
			: base(MailSrvProviderFlags.BackupMessages | MailSrvProviderFlags.RestoreMessages | MailSrvProviderFlags.CheckAccount)
		{
			LoadParameters(new string[] { P_ServerName, P_ServerPort, P_Timeout }, new string[] { "127.0.0.1", "143", "30" });
		}

		public override string IdString
		{
			get { return MAIL_PROVIDER_IMAP4; }
		}

		/// <summary>
		/// A protocol, not a server of this machine: whether one answers shows when it is used.
		/// </summary>
		public override bool Installed
		{
			get { return true; }
		}

		public override string Version
		{
			get { return "IMAP4rev1"; }
		}

		public override string DisplayName
		{
			get { return string.Format("IMAP4 {0}:{1}", Address, Port); }
		}

		public override int Priotity
		{
			get { return LOW_PRIORITY; }
		}

		public string Address
		{
			get { return GetParameterValue(P_ServerName); }
		}

		public int Port
		{
			get { return int.Parse(GetParameterValue(P_ServerPort)); }
		}

		/// <summary>
		/// The time one command may take, in milliseconds (the Timeout parameter is in seconds).
		/// </summary>
		public int TimeOut
		{
			get { return int.Parse(GetParameterValue(P_Timeout)) * 1000; }
		}

		/// <summary>
		/// How often a refused login is tried, a second apart, before the account counts as failed.
		/// </summary>
		public int MaxLoginAttempts
		{
			get { return m_maxLoginAttempts; }
			set { m_maxLoginAttempts = Math.Max(1, value); }
		}

		protected override void doSettingsChanged()
		{
			CloseObjects();
		}

		public override void CloseObjects()
		{
			if (m_client != null)
			{
				try
				{
					if (m_client.IsConnected)
					{
						m_client.Disconnect(true);
						LogDisconnect();
					}
				}
				catch (Exception e)
				{
					MailLogger.IgnoreError(e);
				}
				m_client.Dispose();
				m_client = null;
				m_clientAccount = null;
			}
		}

		protected override bool DoCheckAccount(CMailAccount MailAccount)
		{
			connect(MailAccount);
			return true;
		}

		protected override void DoBackupMessages(CMailAccount MailAccount, MailBackupWriter Dumper)
		{
			ImapClient client = connect(MailAccount);
			int count = 0;
			string tempFile = Path.GetTempFileName();
			try
			{
				foreach (IMailFolder folder in getFolders(client))
				{
					MailLogger.Info(Translator.Format(Translator.SELECT_IMAP_FOLDER, folder.FullName));
					folder.Open(FolderAccess.ReadOnly);
					try
					{
						foreach (IMessageSummary summary in folder.Fetch(0, -1, MessageSummaryItems.UniqueId | MessageSummaryItems.Flags))
						{
							CheckBreak();
							using (Stream body = folder.GetStream(summary.UniqueId))
							using (FileStream file = File.Create(tempFile))
							{
								body.CopyTo(file);
							}
							MailMessage message = new MailMessage(summary.UniqueId.Id.ToString());
							message.SetFolderName(folder.FullName, folder.DirectorySeparator.ToString());
							message.MailMessageFlags = toMailMessageFlags(summary.Flags.GetValueOrDefault(), summary.Keywords);
							message.BodyPath = Dumper.SaveMailMessageBodyFromFile(MailAccount, tempFile);
							Dumper.DumpMessage(message);
							count++;
						}
					}
					finally
					{
						folder.Close();
					}
				}
			}
			catch (Exception e)
			{
				throw failed(e);
			}
			finally
			{
				File.Delete(tempFile);
			}
			LogMessageCount(count, MailAccount);
		}

		protected override void DoRestoreMessage(CMailAccount mailAccount, MailMessage mailMessage, MailBackupReader mailBackupReader)
		{
			ImapClient client = connect(mailAccount);
			string tempFile = Path.GetTempFileName();
			try
			{
				mailBackupReader.SaveMailMessageBodyToFile(mailMessage, tempFile);
				MimeMessage body = MimeMessage.Load(tempFile);

				IMailFolder folder = getFolder(client, mailMessage.GetFolderName(client.Inbox.DirectorySeparator.ToString()), true);
				folder.Open(FolderAccess.ReadWrite);
				try
				{
					AppendRequest request = new AppendRequest(body, toMessageFlags(mailMessage.MailMessageFlags), toKeywords(mailMessage.MailMessageFlags));
					request.InternalDate = getReceivedDate(File.ReadAllBytes(tempFile));
					folder.Append(request);
				}
				finally
				{
					folder.Close();
				}
			}
			catch (Exception e)
			{
				throw failed(e);
			}
			finally
			{
				File.Delete(tempFile);
			}
			if (MailMigratorConfig.ImapSendDelay > 0)
				Thread.Sleep(MailMigratorConfig.ImapSendDelay);
		}

		/// <summary>
		/// The names of the account's folders, each with MailMessage.StdFolderDelimiter where the
		/// server has its hierarchy delimiter.
		/// </summary>
		public List<string> loadFolders(CMailAccount mailAccount)
		{
			ImapClient client = connect(mailAccount);
			List<string> result = new List<string>();
			try
			{
				foreach (IMailFolder folder in getFolders(client))
				{
					MailMessage name = new MailMessage(null);
					name.SetFolderName(folder.FullName, folder.DirectorySeparator.ToString());
					result.Add(name.FolderName);
				}
			}
			catch (Exception e)
			{
				throw failed(e);
			}
			return result;
		}

		/// <summary>
		/// Selects (opens and closes) a folder given with "/" between its levels, as a server
		/// that indexes a folder when it is selected needs it.
		/// </summary>
		public void SelectBox(CMailAccount mailAccount, string box)
		{
			ImapClient client = connect(mailAccount);
			try
			{
				string name = MailMessage.MakeFolderName(box.Replace("/", MailMessage.StdFolderDelimiter), client.Inbox.DirectorySeparator.ToString());
				IMailFolder folder = getFolder(client, name, false);
				folder.Open(FolderAccess.ReadOnly);
				folder.Close();
			}
			catch (Exception e)
			{
				throw failed(e);
			}
		}

		/// <summary>
		/// The connection for this account, logged in; a connection of another account is ended
		/// first.
		/// </summary>
		private ImapClient connect(CMailAccount mailAccount)
		{
			if (m_client != null && m_client.IsConnected && m_client.IsAuthenticated && ReferenceEquals(m_clientAccount, mailAccount))
				return m_client;

			CloseObjects();
			ImapClient client = new ImapClient();
			client.Timeout = TimeOut;
			try
			{
				LogConnectStarted();
				client.Connect(Address, Port, SecureSocketOptions.None);
				LogConnectFinished();
			}
			catch (Exception e)
			{
				client.Dispose();
				if (e is TimeoutException)
					throw new MailSrvProviderTimeOutException(string.Format("Connection to {0} timed out", DisplayName), e);
				throw new MailSrvProviderConnectException(string.Format("Cannot connect to {0}: {1}", DisplayName, e.Message), e);
			}

			for (int attempt = 1; ; attempt++)
			{
				try
				{
					client.Authenticate(mailAccount.UserNameWithDomain, mailAccount.UserPassword);
					break;
				}
				catch (AuthenticationException e)
				{
					if (attempt < MaxLoginAttempts)
					{
						Thread.Sleep(1000);
						continue;
					}
					client.Dispose();
					throw new MailSrvProviderAccounException(string.Format("Login of {0} to {1} failed: {2}", mailAccount.DisplayName, DisplayName, e.Message), e);
				}
				catch (Exception e)
				{
					client.Dispose();
					throw failed(e);
				}
			}
			m_client = client;
			m_clientAccount = mailAccount;
			return client;
		}

		/// <summary>
		/// A lost connection or a timeout ends the connection and becomes the provider's connect or
		/// timeout error; the provider's own errors and the server's refusals stay as they are.
		/// </summary>
		private Exception failed(Exception e)
		{
			if (e is MailSrvProviderException || e is ImapCommandException || e is FolderNotFoundException)
				return e;
			CloseObjects();
			if (e is TimeoutException)
				return new MailSrvProviderTimeOutException(string.Format("{0} did not answer in time", DisplayName), e);
			if (e is IOException || e is SocketException || e is ImapProtocolException || e is ServiceNotConnectedException)
				return new MailSrvProviderConnectException(string.Format("Connection to {0} failed: {1}", DisplayName, e.Message), e);
			return e;
		}

		/// <summary>
		/// The folders that hold messages, in the server's order.
		/// </summary>
		private static List<IMailFolder> getFolders(ImapClient client)
		{
			List<IMailFolder> result = new List<IMailFolder>();
			result.Add(client.Inbox);
			foreach (IMailFolder folder in client.GetFolders(client.PersonalNamespaces[0]))
			{
				if (folder == client.Inbox || string.Equals(folder.FullName, client.Inbox.FullName, StringComparison.OrdinalIgnoreCase))
					continue;
				if ((folder.Attributes & (FolderAttributes.NoSelect | FolderAttributes.NonExistent)) != 0)
					continue;
				result.Add(folder);
			}
			return result;
		}

		/// <summary>
		/// The folder of this full name (INBOX for an empty one), created with its parents where
		/// missing and create is set.
		/// </summary>
		private static IMailFolder getFolder(ImapClient client, string fullName, bool create)
		{
			if (string.IsNullOrEmpty(fullName) || string.Equals(fullName, "INBOX", StringComparison.OrdinalIgnoreCase))
				return client.Inbox;
			try
			{
				return client.GetFolder(fullName);
			}
			catch (FolderNotFoundException)
			{
				if (!create)
					throw;
			}
			char separator = client.Inbox.DirectorySeparator;
			int pos = fullName.LastIndexOf(separator);
			IMailFolder parent = pos < 0 ? client.GetFolder(client.PersonalNamespaces[0]) : getFolder(client, fullName.Substring(0, pos), true);
			return parent.Create(fullName.Substring(pos + 1), true);
		}

		/// <summary>
		/// When the message reached its server: the date of its topmost Received header, else its Date
		/// header; null where neither reads as a date.
		/// </summary>
		private static DateTimeOffset? getReceivedDate(byte[] body)
		{
			CRfc822Reader reader = new CRfc822Reader(body);
			try
			{
				List<DateTime> received = reader.ReceivedDateAsDateTime;
				if (received.Count > 0)
					return received[0];
				DateTime? date = reader.DateAsDateTime;
				return date.HasValue ? date.Value : (DateTimeOffset?)null;
			}
			catch (FormatException)
			{
				return null;
			}
		}

		private static CIMAP4MailMessageFlags toMailMessageFlags(MessageFlags flags, IEnumerable<string> keywords)
		{
			CIMAP4MailMessageFlags result = CIMAP4MailMessageFlags.None;
			if ((flags & MessageFlags.Seen) != 0)
				result |= CIMAP4MailMessageFlags.Seen;
			if ((flags & MessageFlags.Answered) != 0)
				result |= CIMAP4MailMessageFlags.Answered;
			if ((flags & MessageFlags.Flagged) != 0)
				result |= CIMAP4MailMessageFlags.Flagged;
			if ((flags & MessageFlags.Draft) != 0)
				result |= CIMAP4MailMessageFlags.Draft;
			if ((flags & MessageFlags.Deleted) != 0)
				result |= CIMAP4MailMessageFlags.Deleted;
			if (keywords != null)
				result |= MailMessage.GetMailMessageFlagsFromString(string.Join(" ", keywords)) & (CIMAP4MailMessageFlags.Forwarded | CIMAP4MailMessageFlags.MDNSent);
			return result;
		}

		private static MessageFlags toMessageFlags(CIMAP4MailMessageFlags flags)
		{
			MessageFlags result = MessageFlags.None;
			if ((flags & CIMAP4MailMessageFlags.Seen) != 0)
				result |= MessageFlags.Seen;
			if ((flags & CIMAP4MailMessageFlags.Answered) != 0)
				result |= MessageFlags.Answered;
			if ((flags & CIMAP4MailMessageFlags.Flagged) != 0)
				result |= MessageFlags.Flagged;
			if ((flags & CIMAP4MailMessageFlags.Draft) != 0)
				result |= MessageFlags.Draft;
			if ((flags & CIMAP4MailMessageFlags.Deleted) != 0)
				result |= MessageFlags.Deleted;
			return result;
		}

		private static List<string> toKeywords(CIMAP4MailMessageFlags flags)
		{
			List<string> result = new List<string>();
			if ((flags & CIMAP4MailMessageFlags.Forwarded) != 0)
				result.Add("$Forwarded");
			if ((flags & CIMAP4MailMessageFlags.MDNSent) != 0)
				result.Add("$MDNSent");
			return result;
		}
	}
}
