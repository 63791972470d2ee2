using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Runtime.ExceptionServices;
using System.Runtime.Serialization;
using System.Xml;
using ICSharpCode.SharpZipLib.Zip;
using MailMsgMigrMng;
using Microsoft.Win32;
using ProviderTests;
using Xunit;

namespace MailEnablemailsrvprovider.Tests
{
	// The registry and the provider's mail root, read once, are static.
	[Collection("mailenable")]
	public class MailEnableTests
	{
		static readonly string Root = Path.Combine(Path.GetTempPath(), "mailenable-" + Guid.NewGuid().ToString("N"));

		static MailEnableTests()
		{
			// Mono's machine registry lives in files under this folder; set before the registry is first read.
			Directory.CreateDirectory(Path.Combine(Root, "registry"));
			Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(Root, "registry"));
			using (RegistryKey key = Registry.LocalMachine.CreateSubKey(@"SOFTWARE\Mail Enable\Mail Enable"))
			{
				key.SetValue("Version", "10.0");
				key.SetValue("Data Directory", Path.Combine(Root, "data"));
			}
			// A mail root that starts with one backslash lies under the data directory.
			using (RegistryKey key = Registry.LocalMachine.CreateSubKey(@"SOFTWARE\Mail Enable\Mail Enable\connectors\sf"))
				key.SetValue("Mail Root Directory", @"\Postoffices");
		}

		/// <summary>The provider; its constructor asks COM for the mailbox class, which Mono refuses.</summary>
		static MailEnableSrvProvider provider()
		{
			return (MailEnableSrvProvider)FormatterServices.GetUninitializedObject(typeof(MailEnableSrvProvider));
		}

		static object call(object target, string method, params object[] args)
		{
			try
			{
				return target.GetType().GetMethod(method, BindingFlags.NonPublic | BindingFlags.Instance).Invoke(target, args);
			}
			catch (TargetInvocationException e)
			{
				ExceptionDispatchInfo.Capture(e.InnerException).Throw();
				throw;
			}
		}

		static CMailAccount account(string user)
		{
			if (Directory.Exists(folderOf(user)))
				Directory.Delete(folderOf(user), true);
			return new CMailAccount(user, "secret", "example.com");
		}

		static string folderOf(string user, params string[] folders)
		{
			return Path.Combine(new[] { Root, "data", "Postoffices", "example.com", "MAILROOT", user }.Concat(folders).ToArray());
		}

		static string body(string subject)
		{
			return "From: sender@example.net\r\nSubject: " + subject + "\r\n\r\nBody of " + subject + "\r\n";
		}

		/// <summary>Writes a folder's messages (file name, subject, flags) and its _index.xml.</summary>
		static void folder(string path, params Tuple<string, string, string>[] messages)
		{
			Directory.CreateDirectory(path);
			foreach (var m in messages)
				File.WriteAllText(Path.Combine(path, m.Item1), body(m.Item2));
			index(path, messages.Select(m => Tuple.Create(m.Item1, m.Item3)));
		}

		/// <summary>The folder's index: one ELEMENT a message file with its FLAGSTATUS.</summary>
		static void index(string path, IEnumerable<Tuple<string, string>> entries)
		{
			File.WriteAllText(Path.Combine(path, "_index.xml"), "<MAILBOX>" + string.Concat(entries.Select(e =>
				string.Format("<ELEMENT ID=\"{0}\"><FLAGSTATUS>{1}</FLAGSTATUS><SIZE>100</SIZE></ELEMENT>", e.Item1, e.Item2))) + "</MAILBOX>");
		}

		static string backup(MailEnableSrvProvider p, CMailAccount account)
		{
			string zip = Path.Combine(Root, Guid.NewGuid().ToString("N") + ".zip");
			ProviderDumps.Backup(zip, account, writer => call(p, "DoBackupMessages", account, writer));
			return zip;
		}

		static List<string> dumped(string zip)
		{
			return ProviderDumps.Dumped(zip);
		}

		static StringDictionary restore(MailEnableSrvProvider p, string zip, CMailAccount target)
		{
			return ProviderDumps.Restore(zip, (message, reader) => call(p, "DoRestoreMessage", target, message, reader));
		}

		static void alicesMailbox()
		{
			folder(folderOf("alice", "Inbox"), Tuple.Create("1.mai", "hello", "\\Seen"), Tuple.Create("2.mai", "urgent", "\\Flagged \\Answered"));
			folder(folderOf("alice", "Inbox", "Work"), Tuple.Create("3.mai", "plan", "\\Draft"));
			folder(folderOf("alice", "Sent Items"), Tuple.Create("4.mai", "sent", "\\Seen"));
			folder(folderOf("alice", "Contacts"), Tuple.Create("5.mai", "card", ""));
		}

		[Fact]
		public void BacksUpTheMailboxFoldersWithTheFlagsOfTheirIndexButNotTheContacts()
		{
			CMailAccount alice = account("alice");
			alicesMailbox();

			Assert.Equal(new[] { "Inbox/Work|\\Draft|plan", "Inbox|\\Answered \\Flagged|urgent", "Inbox|\\Seen|hello", "Sent Items|\\Seen|sent" },
				dumped(backup(provider(), alice)));
		}

		// The restore writes each message under its UID into the folder of its name; the indexes are
		// removed, and the flags go into the index the server writes again for each folder.
		[Fact]
		public void RestoredMessagesAndFlagsAreReadBackByTheBackup()
		{
			CMailAccount alice = account("alice");
			alicesMailbox();
			MailEnableSrvProvider p = provider();
			string zip = backup(p, alice);
			CMailAccount bob = account("bob");
			folder(folderOf("bob", "Inbox"), Tuple.Create("9.mai", "old", "\\Seen"));

			StringDictionary restored = restore(p, zip, bob);
			p.RegisterRestoredMessages(bob, restored);

			Assert.Empty(Directory.GetFiles(folderOf("bob"), "_index.xml", SearchOption.AllDirectories));
			Assert.Equal(new[] { "1.mai", "2.mai", "9.mai" }, Directory.GetFiles(folderOf("bob", "Inbox"), "*.mai").Select(Path.GetFileName).OrderBy(n => n));
			// The server indexes a folder again (unflagged) when the IMAP login of
			// RegisterRestoredMessages selects it; the provider then writes the restored flags into it.
			foreach (string[] box in new[] { new[] { "Inbox" }, new[] { "Inbox", "Work" }, new[] { "Sent Items" } })
			{
				index(folderOf("bob", box), Directory.GetFiles(folderOf("bob", box), "*.mai").Select(f => Tuple.Create(Path.GetFileName(f), "")));
				call(p, "saveMessageFlags", folderOf("bob", box), restored);
			}
			Assert.Equal(new[] { "Inbox/Work|\\Draft|plan", "Inbox|\\Answered \\Flagged|urgent", "Inbox|\\Seen|hello", "Inbox||old", "Sent Items|\\Seen|sent" },
				dumped(backup(p, bob)));
		}

		// Without a UID a message takes the next free import name, which becomes its UID; the inbox
		// must be there already, other folders are made; none may lie outside the mailbox.
		[Fact]
		public void RestoreNamesMessagesWithoutUidAndKeepsToTheMailbox()
		{
			CMailAccount bob = account("bob");
			Directory.CreateDirectory(folderOf("bob"));
			MailEnableSrvProvider p = provider();
			string zip = backup(p, bob);
			MailMessage first = new MailMessage(null) { BodyContent = System.Text.Encoding.ASCII.GetBytes(body("first")) };

			Assert.Throws<MailSrvProviderAccounException>(() => call(p, "DoRestoreMessage", bob, first, new MailBackupReader(zip)));

			Directory.CreateDirectory(folderOf("bob", "Inbox"));
			File.WriteAllText(folderOf("bob", "Inbox", "import1.mai"), body("there"));
			call(p, "DoRestoreMessage", bob, first, new MailBackupReader(zip));
			Assert.Matches("^import[0-9]+$", first.UID);
			Assert.NotEqual("import1", first.UID);
			Assert.Equal(body("first"), File.ReadAllText(folderOf("bob", "Inbox", first.UID + ".mai")));

			MailMessage archived = new MailMessage("7") { BodyContent = System.Text.Encoding.ASCII.GetBytes(body("archived")) };
			archived.SetFolderName("Archive/2024", "/");
			call(p, "DoRestoreMessage", bob, archived, new MailBackupReader(zip));
			Assert.True(File.Exists(folderOf("bob", "Archive", "2024", "7.mai")));

			MailMessage escaping = new MailMessage("8") { BodyContent = System.Text.Encoding.ASCII.GetBytes(body("x")) };
			escaping.SetFolderName("../alice", "/");
			Assert.Throws<MailSrvProviderAccounException>(() => call(p, "DoRestoreMessage", bob, escaping, new MailBackupReader(zip)));
		}
	}
}
