/*
 * Tests MailMigratorMng end to end against the IMAP server behind the Dovecot helper. A test seeds
 * source mailboxes, loads settings and providers with UseConfig, backs up to a zip or a folder,
 * then restores into other accounts and compares mailboxes with Dovecot.Read. Admin and trace
 * messages land in static in-memory log writers, which the constructor drains so each test asserts
 * only on its own entries. Further tests cover the named stop event, how Mail.config provider
 * settings are applied, and restoring hand-built old dump layouts.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Runtime.Serialization.Formatters.Binary;
using System.Threading;
using System.Xml;
using ForeignMigratorCore.Logger;
using ICSharpCode.SharpZipLib.Zip;
using ICSharpCode.SharpZipLib.Zip.Compression.Streams;
using MailKit;
using TCPmailsrvprovider;
using Xunit;
using MigratorLogger = ForeignMigratorCore.Logger.Logger;

namespace MailMsgMigrMng.Tests
{
	// The provider registry, Mail.config's settings, the logger and the stop event are static.
	[Collection("mail migrator")]
	public class MailMigratorMngTests
	{
		/// <summary>
		/// Both writers are registered once per process, when the type initializes. AddLogWriter
		/// returns the writer it was given, which is cast back so its entries can be extracted.
		/// </summary>
		static readonly AdminMemoryLogWriter Admin = (AdminMemoryLogWriter)MigratorLogger.AddLogWriter(new AdminMemoryLogWriter("mailmng-admin"));
		static readonly TraceMemoryLogWriter Trace = (TraceMemoryLogWriter)MigratorLogger.AddLogWriter(new TraceMemoryLogWriter("mailmng-trace"));

		public MailMigratorMngTests()
		{
			// The extracted entries are thrown away, so messages from earlier tests do not appear
			// in this test's assertions.
			Admin.ExtractAll();
			Trace.ExtractAll();
		}

		/// <summary>Reads Mail.config's text and loads the providers beside the IMAP4 provider.</summary>
		internal static void UseConfig(string mailConfig)
		{
			// The settings are read first, then providers are loaded from the folder that holds
			// the IMAP4 provider's assembly.
			MailMigratorConfig.ReadConfig(mailConfig);
			MailSrvProvider.LoadMailProviders(Path.GetDirectoryName(typeof(IMAP4MailSrvBackupProvider).Assembly.Location), true);
		}

		static string account(string name, string password, string domain, string storedDomain = null)
		{
			// StoredDomain is written only when given. backupForRestore uses it to file a source
			// account under another domain in the dump.
			return string.Format("<Account Name=\"{0}\" Pwd=\"{1}\" Domain=\"{2}\"{3} />", name, password, domain,
				storedDomain == null ? "" : " StoredDomain=\"" + storedDomain + "\"");
		}

		static MailMigratorMng manager(params string[] accounts)
		{
			MailMigratorMng mng = new MailMigratorMng();
			// The accounts are concatenated inside one Accounts element; with none, the element is
			// empty.
			mng.SetMailAccounts("<Accounts>" + string.Join("", accounts) + "</Accounts>");
			return mng;
		}

		/// <summary>Backs up the test.example.com accounts to a zip, stored under restore.example.com.</summary>
		static string backupForRestore(params string[] names)
		{
			string zip = Path.Combine(Dovecot.TempFolder("mailmng"), "dump.zip");
			manager(names.Select(n => account(n, Dovecot.Password, "test.example.com", "restore.example.com")).ToArray()).BackupMessages(zip, "IMAP4");
			return zip;
		}

		static string[] adminMessages()
		{
			// Drains the admin writer and keeps only the message texts.
			return Array.ConvertAll(Admin.ExtractAll(), d => d.Message);
		}

		[Fact]
		public void BacksUpToAZipAndRestoresIntoOtherAccountsWithFoldersAndFlags()
		{
			// Both mailboxes are emptied first, so the exact lists asserted below hold.
			Dovecot.Clear("t1@test.example.com", "t1@restore.example.com");
			Dovecot.Append("t1@test.example.com", "INBOX", "first", MessageFlags.Seen);
			Dovecot.Append("t1@test.example.com", "INBOX", "second", MessageFlags.Flagged, "$Forwarded");
			Dovecot.Append("t1@test.example.com", "Work/Projects", "plan", MessageFlags.Answered | MessageFlags.Draft);
			UseConfig(Dovecot.MailConfig("IMAP4"));

			string zip = backupForRestore("t1");

			using (ZipFile archive = new ZipFile(zip))
			{
				// Entry names are sorted ordinally. Messages are numbered Msg1 to Msg3 in the
				// order they were appended.
				Assert.Equal(new[] { "MailMigrator.xml", "t1@restore.example.com/Msg1.msg", "t1@restore.example.com/Msg2.msg", "t1@restore.example.com/Msg3.msg" },
					archive.Cast<ZipEntry>().Select(e => e.Name).OrderBy(n => n, StringComparer.Ordinal));
				XmlDocument description = new XmlDocument();
				description.Load(archive.GetInputStream(archive.GetEntry("MailMigrator.xml")));
				XmlElement stored = (XmlElement)description.SelectSingleNode("/Accounts/Account");
				// The stored Pwd is empty, and the domain is the StoredDomain, not the source
				// domain.
				Assert.Equal(new[] { "t1", "", "restore.example.com" }, new[] { stored.GetAttribute("Name"), stored.GetAttribute("Pwd"), stored.GetAttribute("Domain") });
				// Folder levels are joined by the <?FolderDelimiter?> token in place of the
				// server's delimiter. Flags list system flags first, then keywords.
				Assert.Equal(new[] { "INBOX|\\Seen", "INBOX|\\Flagged $Forwarded", "Work<?FolderDelimiter?>Projects|\\Answered \\Draft" },
					stored.ChildNodes.Cast<XmlElement>().Select(m => m.GetAttribute("Folder") + "|" + m.GetAttribute("Flags")));
				// Each message's Body attribute names its zip entry; here it is the first
				// message's.
				string body = new StreamReader(archive.GetInputStream(archive.GetEntry(((XmlElement)stored.FirstChild).GetAttribute("Body")))).ReadToEnd();
				Assert.Contains("Subject: first", body);
			}

			manager(account("t1", Dovecot.Password, "restore.example.com")).RestoreMessages(zip, "IMAP4");

			Assert.Equal(new[] { "INBOX: first [\\Seen]", "INBOX: second [\\Flagged $Forwarded]", "Work/Projects: plan [\\Answered \\Draft]" },
				Dovecot.Read("t1@restore.example.com"));
			// Beyond the exact list, the whole restored mailbox must match the source in Read's
			// form.
			Assert.Equal(Dovecot.Read("t1@test.example.com"), Dovecot.Read("t1@restore.example.com"));
		}

		[Fact]
		public void BacksUpToAFolderWithOneFileAMessage()
		{
			Dovecot.Clear("t2@test.example.com");
			Dovecot.Append("t2@test.example.com", "INBOX", "in a folder", MessageFlags.None);
			UseConfig(Dovecot.MailConfig("IMAP4"));
			string folder = Dovecot.TempFolder("mailmng-folder");

			manager(account("t2", Dovecot.Password, "test.example.com")).BackupMessagesToFolder(folder, "IMAP4");

			// The folder variant writes the same layout as plain files. Without StoredDomain,
			// entries sit under the account's own domain.
			Assert.Contains("Body=\"t2@test.example.com/Msg1.msg\"", File.ReadAllText(Path.Combine(folder, "MailMigrator.xml")));
			Assert.Contains("Subject: in a folder", File.ReadAllText(Path.Combine(folder, "t2@test.example.com", "Msg1.msg")));
		}

		[Fact]
		public void RestoresOnlyTheListedAccountsAndGoesOnAfterOneFails()
		{
			Dovecot.Clear("t2@test.example.com", "t3@test.example.com", "t4@test.example.com", "t2@restore.example.com", "t3@restore.example.com", "t4@restore.example.com");
			foreach (string user in new[] { "t2", "t3", "t4" })
				Dovecot.Append(user + "@test.example.com", "INBOX", "for " + user, MessageFlags.Seen);
			UseConfig(Dovecot.MailConfig("IMAP4"));
			string zip = backupForRestore("t2", "t3", "t4");
			// Drops the backup's admin messages, so only the restore's messages are checked.
			Admin.ExtractAll();

			// t3's login fails, t1 is not in the dump, t4 is not listed.
			manager(account("t2", Dovecot.Password, "restore.example.com"), account("t3", "wrong", "restore.example.com"), account("t1", Dovecot.Password, "restore.example.com"))
				.RestoreMessages(zip, "IMAP4");

			// t2 is restored even though the listed t3 fails. t1 is looked up but missing from the
			// dump, and t4 is in the dump but not listed, so it stays empty.
			Assert.Equal(new[] { "INBOX: for t2 [\\Seen]" }, Dovecot.Read("t2@restore.example.com"));
			Assert.Empty(Dovecot.Read("t3@restore.example.com"));
			Assert.Empty(Dovecot.Read("t4@restore.example.com"));
			string[] logged = adminMessages();
			Assert.Contains(Translator.RESTORE_ACCOUNT_NOT_FOUND, logged);
			// After one failed account, the summary error is logged.
			Assert.Contains(Translator.ERR_RESTORE_ACCOUNTS_HAS_ERRORS, logged);
		}

		// With no provider for the account, smart restore puts the messages in through the local IMAP
		// server (127.0.0.1:143); without it they stay out.
		[Theory]
		[InlineData(true)]
		[InlineData(false)]
		public void SmartRestoreGoesThroughTheLocalImapServerFirst(bool smartRestore)
		{
			Dovecot.Clear("t4@test.example.com", "t4@restore.example.com");
			Dovecot.Append("t4@test.example.com", "Archive", "kept", MessageFlags.Seen);
			UseConfig(Dovecot.MailConfig("IMAP4"));
			// The dump is made while the server is reachable; the config is then switched for the
			// restore.
			string zip = backupForRestore("t4");
			// The configured IMAP4 server is away, so no provider takes the account.
			UseConfig(Dovecot.MailConfig("", "", smartRestore, 1));

			// No provider name is passed to the restore.
			manager(account("t4", Dovecot.Password, "restore.example.com")).RestoreMessages(zip, null);

			// Smart restore on gives the restored message; off leaves the mailbox empty.
			Assert.Equal(smartRestore ? new[] { "Archive: kept [\\Seen]" } : new string[0], Dovecot.Read("t4@restore.example.com"));
		}

		[Fact]
		public void TheStopEventBreaksTheBackup()
		{
			UseConfig(Dovecot.MailConfig("IMAP4"));
			string zip = Path.Combine(Dovecot.TempFolder("mailmng-stop"), "dump.zip");
			MailMigratorMng mng = manager(account("t1", Dovecot.Password, "test.example.com"), account("t2", Dovecot.Password, "test.example.com"));
			// The named event is what WantBreakProcess checks. It is manual-reset, so it stays
			// signalled through the whole backup until Reset.
			using (EventWaitHandle stop = new EventWaitHandle(false, EventResetMode.ManualReset, "mailmigrmngfinishevent"))
			{
				stop.Set();
				try
				{
					// This confirms the signal is visible before the backup starts.
					Assert.True(MailMigratorMng.WantBreakProcess());
					mng.BackupMessages(zip, "IMAP4");
				}
				finally
				{
					// Resetting in finally keeps a failed assertion from leaving later tests
					// stopped.
					stop.Reset();
				}
			}

			Assert.False(MailMigratorMng.WantBreakProcess());
			Assert.Contains(Translator.ERR_CANNOT_CONTINUE_BACKUP, adminMessages());
			using (ZipFile archive = new ZipFile(zip))
				Assert.Equal("MailMigrator.xml", Assert.Single(archive.Cast<ZipEntry>()).Name);
		}

		// A stop during an account's messages ends the restore there: the next account is not begun.
		[Fact]
		public void TheStopEventBreaksTheRestore()
		{
			Dovecot.Clear("t1@test.example.com", "t2@test.example.com");
			Dovecot.Append("t1@test.example.com", "INBOX", "one", MessageFlags.None);
			Dovecot.Append("t2@test.example.com", "INBOX", "two", MessageFlags.None);
			UseConfig(Dovecot.MailConfig("IMAP4"));
			string zip = backupForRestore("t1", "t2");
			// Drops the backup's admin messages, so the restore's start messages can be counted.
			Admin.ExtractAll();
			using (EventWaitHandle stop = new EventWaitHandle(false, EventResetMode.ManualReset, "mailmigrmngfinishevent"))
			{
				stop.Set();
				try
				{
					// No accounts are listed. Exactly one RESTORE_ACCOUNT_STARTED entry shows one
					// of the two dumped accounts began before the stop took effect.
					manager().RestoreMessages(zip, "IMAP4");
				}
				finally
				{
					stop.Reset();
				}
			}

			string[] logged = adminMessages();
			Assert.Contains(Translator.ERR_CANNOT_CONTINUE_RESTORE, logged);
			Assert.Single(logged, m => m == Translator.RESTORE_ACCOUNT_STARTED);
		}

		[Fact]
		public void ProvidersComeFromTheFolderWithMailConfigsSettings()
		{
			// Provider names match case-insensitively ("imap4" sets the IMAP4 provider, fetched as
			// "Imap4"). Timeout 45 becomes TimeOut 45000, so the value is multiplied by 1000.
			UseConfig("<MailMigrator><Providers><Provider idString=\"IMail\" Port=\"1\" /><Provider idString=\"Unknown\" Port=\"2\" />" +
				"<Provider idString=\"imap4\" Port=\"10993\" Timeout=\"45\" /></Providers></MailMigrator>");

			IMAP4MailSrvBackupProvider imap = Assert.IsType<IMAP4MailSrvBackupProvider>(MailSrvProvider.GetProvider("Imap4", true));
			Assert.Equal(new[] { 10993, 45000 }, new[] { imap.Port, imap.TimeOut });
			// IMail's settings are dropped silently: that provider is retired.
			Assert.Equal("Unknown Provider 'Unknown'!", Assert.Single(Trace.ExtractAll(), d => d.Level == LogLevel.Error).Message);

			// Smart restore's own instance: the local server, the registered provider's timeout.
			IMAP4MailSrvBackupProvider local = Assert.IsType<IMAP4MailSrvBackupProvider>(MailSrvProvider.CreateIMAPProvider());
			Assert.NotSame(imap, local);
			Assert.Equal(new object[] { "127.0.0.1", 143, 45000 }, new object[] { local.Address, local.Port, local.TimeOut });
		}

		[Fact]
		public void OldDumpShapesAreRestored()
		{
			// Nothing is backed up here; the dump is built by hand below.
			Dovecot.Clear("t3@restore.example.com");
			UseConfig(Dovecot.MailConfig("IMAP4"));
			string zip = Path.Combine(Dovecot.TempFolder("mailmng-old"), "old.zip");
			using (ZipOutputStream archive = new ZipOutputStream(File.Create(zip)))
			{
				// Two old forms are used: a MessageFile element naming a zip entry, and a Message
				// element holding the bytes inline as base64. The inline message has an empty
				// folder, which restores into INBOX.
				addEntry(archive, "t3/message.bin", oldMessage("7", "stored in an entry", "Old<?FolderDelimiter?>Mail", CIMAP4MailMessageFlags.Answered));
				string inline = Convert.ToBase64String(oldMessage("8", "stored inline", "", CIMAP4MailMessageFlags.Seen | CIMAP4MailMessageFlags.Flagged));
				addEntry(archive, "MailMigrator.xml", System.Text.Encoding.UTF8.GetBytes(
					"<Accounts><Account Name=\"t3\" Pwd=\"\" Domain=\"restore.example.com\"><MessageFile>t3/message.bin</MessageFile><Message>" + inline + "</Message></Account></Accounts>"));
			}

			manager(account("t3", Dovecot.Password, "restore.example.com")).RestoreMessages(zip, "IMAP4");

			// The folder token in "Old<?FolderDelimiter?>Mail" comes back as the Old/Mail folder,
			// with each old flag value mapped to its IMAP flag.
			Assert.Equal(new[] { "INBOX: stored inline [\\Seen \\Flagged]", "Old/Mail: stored in an entry [\\Answered]" }, Dovecot.Read("t3@restore.example.com"));
		}

		/// <summary>A message as old dumps hold it: a serialized CIMAP4MailMessage, deflated.</summary>
		static byte[] oldMessage(string uid, string subject, string folder, CIMAP4MailMessageFlags flags)
		{
			// GetField with NonPublic does not return private fields declared on a base class, so
			// each field is fetched from the type that declares it.
			Assembly assembly = typeof(MailMessage).Assembly;
			Type type = assembly.GetType("MailMsgMigrMng.CIMAP4MailMessage");
			// The true argument lets Activator use a non-public parameterless constructor.
			object message = Activator.CreateInstance(type, true);
			BindingFlags fields = BindingFlags.Instance | BindingFlags.NonPublic;
			assembly.GetType("MailMsgMigrMng.CMailMessage").GetField("m_uid", fields).SetValue(message, uid);
			assembly.GetType("MailMsgMigrMng.CRfc822MailMessage").GetField("m_bodyStream", fields).SetValue(message,
				new MemoryStream(System.Text.Encoding.ASCII.GetBytes("From: old@example.net\r\nSubject: " + subject + "\r\n\r\nold body\r\n")));
			type.GetField("m_folderName", fields).SetValue(message, folder);
			type.GetField("m_msgFlags", fields).SetValue(message, flags);

			// ToArray is read after the using block, once the deflater has written its final data;
			// MemoryStream.ToArray works even on a closed stream.
			MemoryStream result = new MemoryStream();
			using (DeflaterOutputStream deflater = new DeflaterOutputStream(result))
				new BinaryFormatter().Serialize(deflater, message);
			return result.ToArray();
		}

		static void addEntry(ZipOutputStream archive, string name, byte[] content)
		{
			// Each call writes one complete entry. The message entry is added before
			// MailMigrator.xml, which refers to it.
			archive.PutNextEntry(new ZipEntry(name));
			archive.Write(content, 0, content.Length);
			archive.CloseEntry();
		}
	}
}
