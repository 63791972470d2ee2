/*
 * Each test builds an IMail server in a per-run temp folder, backs up accounts through
 * MailMigratorMng.BackupMessages, and reads the zip back. The static constructor points Mono's
 * registry at that folder before any registry read. Each instance constructor clears the admin log
 * and the mail folder, recreates the Ipswitch keys (version and one domain whose TopDir is
 * Root\mail) and reloads the providers. A test then registers users, writes mailboxes with
 * IMailMailbox, backs them up into a fresh zip and compares what dumped lists.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using System.Xml;
using ForeignMigratorCore.Logger;
using ICSharpCode.SharpZipLib.Zip;
using IMailmailsrvprovider;
using MailMsgMigrMng;
using Microsoft.Win32;
using Xunit;
using MigratorLogger = ForeignMigratorCore.Logger.Logger;

namespace IMailmailsrvprovider.Tests
{
	// The registry, the provider registry and the logger are static. Paths under TopDir are named
	// with backslashes, as on Windows: the tests run with MONO_IOMAP=all.
	[Collection("imail")]
	public class IMailBackupTests
	{
		const string Domain = "imail.example.com";
		/// <summary>
		/// Code page 28591 maps each byte to one char, so the 8-bit byte IMailMailbox wrote for "é"
		/// reads back as the same character.
		/// </summary>
		static readonly Encoding Latin1 = Encoding.GetEncoding(28591);
		/// <summary>
		/// Static, so every test of the class shares this root and the registry folder under it.
		/// </summary>
		static readonly string Root = Path.Combine(Path.GetTempPath(), "imail-" + Guid.NewGuid().ToString("N"));
		/// <summary>
		/// Added once for the class; entries from all tests pile up here until ExtractAll drains
		/// them.
		/// </summary>
		static readonly AdminMemoryLogWriter Admin = (AdminMemoryLogWriter)MigratorLogger.AddLogWriter(new AdminMemoryLogWriter("imail-admin"));

		static IMailBackupTests()
		{
			// Mono's machine registry lives in files under this folder; set before the registry is first read.
			Directory.CreateDirectory(Path.Combine(Root, "registry"));
			Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(Root, "registry"));
		}

		public IMailBackupTests()
		{
			// Drains entries left by earlier tests, so Assert.Contains checks only this test's
			// admin messages.
			Admin.ExtractAll();
			if (Directory.Exists(Path.Combine(Root, "mail")))
				Directory.Delete(Path.Combine(Root, "mail"), true);
			// The false argument tolerates a missing key; this drops users registered by earlier
			// tests.
			Registry.LocalMachine.DeleteSubKeyTree(@"SOFTWARE\Ipswitch", false);
			using (RegistryKey global = Registry.LocalMachine.CreateSubKey(@"SOFTWARE\Ipswitch\IMail\Global"))
				global.SetValue("Version", "12.5");
			using (RegistryKey domain = Registry.LocalMachine.CreateSubKey(@"SOFTWARE\Ipswitch\IMail\Domains\" + Domain))
			{
				domain.SetValue("TopDir", Path.Combine(Root, "mail"));
				domain.SetValue("Flags", 0, RegistryValueKind.DWord);
			}
			// Reloads the providers from the folder that holds the IMail provider's assembly.
			MailSrvProvider.LoadMailProviders(Path.GetDirectoryName(typeof(IMailSrvProvider).Assembly.Location), true);
		}

		static void user(string name)
		{
			// A user exists once its subkey is under the domain's Users; the handle is closed at
			// once.
			Registry.LocalMachine.CreateSubKey(@"SOFTWARE\Ipswitch\IMail\Domains\" + Domain + @"\Users\" + name).Close();
		}

		static string userFolder(string name)
		{
			// Matches the domain's TopDir plus users\name, where the provider is expected to look.
			return Path.Combine(Root, "mail", "users", name);
		}

		static MailMigratorMng manager(params string[] names)
		{
			MailMigratorMng mng = new MailMigratorMng();
			foreach (string name in names)
				mng.AddMailAccount(name, "secret", Domain);
			return mng;
		}

		/// <summary>The dump's messages as "account: folder|flags|subject".</summary>
		static List<string> dumped(string zip)
		{
			List<string> result = new List<string>();
			using (ZipFile archive = new ZipFile(zip))
			{
				XmlDocument description = new XmlDocument();
				description.Load(archive.GetInputStream(archive.GetEntry("MailMigrator.xml")));
				foreach (XmlElement stored in description.SelectNodes("/Accounts/Account/MessageFile"))
				{
					string body = new StreamReader(archive.GetInputStream(archive.GetEntry(stored.GetAttribute("Body"))), Latin1).ReadToEnd();
					string subject = body.Split(new[] { "\r\n" }, StringSplitOptions.None)[1].Substring("Subject: ".Length);
					// Folder is empty for the account's root mailbox, e.g. "alice: |\Seen|plan"
					// would be a root message.
					result.Add(string.Format("{0}: {1}|{2}|{3}", ((XmlElement)stored.ParentNode).GetAttribute("Name"), stored.GetAttribute("Folder"), stored.GetAttribute("Flags"), subject));
				}
			}
			return result;
		}

		static string zipPath()
		{
			// A new folder per call keeps tests from reading each other's archives.
			string folder = Path.Combine(Root, Guid.NewGuid().ToString("N"));
			Directory.CreateDirectory(folder);
			return Path.Combine(folder, "imail.zip");
		}

		[Fact]
		public void BacksUpTheAccountFoldersIntoAZip()
		{
			user("alice");
			user("bob");
			// An 8-bit byte of a message is kept as it is.
			IMailMailbox.Mailbox(userFolder("alice"), Tuple.Create(101u, 1, "r\u00e9ad"), Tuple.Create(102u, 2, "unread"));
			IMailMailbox.Mailbox(Path.Combine(userFolder("alice"), "Work"), Tuple.Create(201u, 1, "plan"));
			IMailMailbox.Mailbox(userFolder("bob"), Tuple.Create(301u, 0, "for bob"));
			string zip = zipPath();

			manager("alice", "bob").BackupMessages(zip, "IMail");

			// Alice's root messages come before her Work folder, and her account before bob's.
			Assert.Equal(new[] { "alice: |\\Seen|r\u00e9ad", "alice: ||unread", "alice: Work|\\Seen|plan", "bob: ||for bob" }, dumped(zip));
			using (ZipFile archive = new ZipFile(zip))
				Assert.Equal(IMailMailbox.Message("r\u00e9ad"), new StreamReader(archive.GetInputStream(archive.GetEntry("alice@imail.example.com/Msg1.msg")), Latin1).ReadToEnd());
		}

		// With no provider named, the one that knows the account backs it up; an account no
		// provider knows fails alone.
		[Fact]
		public void WithoutAProviderTheOneThatKnowsTheAccountIsTaken()
		{
			user("alice");
			IMailMailbox.Mailbox(userFolder("alice"), Tuple.Create(1u, 1, "known"));
			string zip = zipPath();

			// "stranger" has no registry key, so no provider knows it and only that account fails.
			manager("stranger", "alice").BackupMessages(zip, null);

			Assert.Equal(new[] { "alice: |\\Seen|known" }, dumped(zip));
			Assert.Contains(Translator.ERR_MAIL_MIGRATION_HAS_ERRORS, Array.ConvertAll(Admin.ExtractAll(), d => d.Message));
		}

		// A mailbox whose index counts more messages than it holds is skipped; the account's other folders
		// are still backed up before the account counts as failed.
		[Fact]
		public void ABrokenIndexFailsTheAccountAfterTheOtherFolders()
		{
			user("alice");
			IMailMailbox.Mailbox(userFolder("alice"), Tuple.Create(1u, 1, "lost"));
			// FileMode.Open keeps the file's length, so only the leading count changes, from 1 to
			// 5, while one record stays.
			using (FileStream index = new FileStream(Path.Combine(userFolder("alice"), "main.uid"), FileMode.Open))
				index.Write(BitConverter.GetBytes(5), 0, 4);
			IMailMailbox.Mailbox(Path.Combine(userFolder("alice"), "Kept"), Tuple.Create(2u, 0, "kept"));
			string zip = zipPath();

			manager("alice").BackupMessages(zip, "IMail");

			Assert.Equal(new[] { "alice: Kept||kept" }, dumped(zip));
			Assert.Contains(Translator.ERR_MAIL_MIGRATION_HAS_ERRORS, Array.ConvertAll(Admin.ExtractAll(), d => d.Message));
		}
	}
}
