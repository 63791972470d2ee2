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

namespace Merakmailsrvprovider.Tests
{
	// The registry and the accounts of the server's classes are static.
	[Collection("merak")]
	public class MerakTests
	{
		static readonly string Root = Path.Combine(Path.GetTempPath(), "merak-" + Guid.NewGuid().ToString("N"));

		static MerakTests()
		{
			// Mono's machine registry lives in files under this folder; set before the registry is first read.
			Directory.CreateDirectory(Path.Combine(Root, "registry"));
			Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(Root, "registry"));
			using (RegistryKey key = Registry.LocalMachine.CreateSubKey(@"SOFTWARE\IceWarp\IceWarp Server"))
				key.SetValue("Version", "10.4.5");
			MerakApi.MailPath = Path.Combine(Root, "mail");
		}

		/// <summary>
		/// The provider as the server's classes would make it: its constructor asks COM for them,
		/// which Mono refuses, so it is made without and handed the classes of MerakServer.cs.
		/// </summary>
		static MerakMailSrvProvider provider()
		{
			MerakMailSrvProvider p = (MerakMailSrvProvider)FormatterServices.GetUninitializedObject(typeof(MerakMailSrvProvider));
			foreach (var field in new[] { Tuple.Create("apiClass", typeof(MerakApi)), Tuple.Create("accountClass", typeof(MerakAccount)), Tuple.Create("domainClass", typeof(MerakDomain)) })
				typeof(MerakMailSrvProvider).GetField(field.Item1, BindingFlags.NonPublic | BindingFlags.Instance).SetValue(p, field.Item2);
			return p;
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

		/// <summary>An account of the server whose mailbox is mail/example.com/&lt;user&gt;.</summary>
		static CMailAccount account(string user, int type)
		{
			MerakApi.Accounts[user + "@example.com"] = new MerakAccount { MailBoxPath = "example.com/" + user + "/", AccountType = type };
			string folder = folderOf(user);
			if (Directory.Exists(folder))
				Directory.Delete(folder, true);
			return new CMailAccount(user, "secret", "example.com");
		}

		static string folderOf(string user, params string[] folders)
		{
			return Path.Combine(new[] { Root, "mail", "example.com", user }.Concat(folders).ToArray());
		}

		static string body(string subject)
		{
			return "From: sender@example.net\r\nSubject: " + subject + "\r\n\r\nBody of " + subject + "\r\n";
		}

		static void message(string folder, string name, string subject)
		{
			Directory.CreateDirectory(folder);
			File.WriteAllText(Path.Combine(folder, name), body(subject));
		}

		static string backup(MerakMailSrvProvider p, CMailAccount account)
		{
			string zip = Path.Combine(Root, Guid.NewGuid().ToString("N") + ".zip");
			ProviderDumps.Backup(zip, account, writer => call(p, "DoBackupMessages", account, writer));
			return zip;
		}

		static List<string> dumped(string zip)
		{
			return ProviderDumps.Dumped(zip);
		}

		static StringDictionary restore(MerakMailSrvProvider p, string zip, CMailAccount target)
		{
			return ProviderDumps.Restore(zip, (message, reader) => call(p, "DoRestoreMessage", target, message, reader));
		}

		[Fact]
		public void BacksUpTheAccountFoldersWithTheFlagsOfTheirIndex()
		{
			CMailAccount alice = account("alice", 2);
			message(folderOf("alice", "inbox"), "20240101000A1-00000000.imap", "hello");
			message(folderOf("alice", "inbox"), "20240101000A2-00000000.imap", "urgent");
			File.WriteAllLines(Path.Combine(folderOf("alice", "inbox"), "imapindex.dat"), new[] { "20240101000A1,0,4", "20240101000A2,0,18" });
			message(folderOf("alice", "~sent"), "20240101000B1-00000000.imap", "sent");
			File.WriteAllLines(Path.Combine(folderOf("alice", "~sent"), "imapindex.dat"), new[] { "20240101000b1,0,20" });
			message(folderOf("alice", "Work", "Projects"), "2.imap", "plan");
			// A message file may start with a line of its UID, which is not part of the message.
			File.WriteAllText(Path.Combine(folderOf("alice", "inbox"), "5.imap"), "0005\r\n" + body("numbered"));

			Assert.Equal(new[] { "Work/Projects||plan", "inbox|\\Answered \\Flagged|urgent", "inbox|\\Seen|hello", "inbox||numbered", "sent|\\Seen \\Answered|sent" },
				dumped(backup(provider(), alice)));
		}

		// A Merak → Merak move: the restore writes each message under its UID into the folder of its
		// name, and the flags go into the index the server builds again once the indexes are gone.
		[Fact]
		public void RestoredMessagesAndFlagsAreReadBackByTheBackup()
		{
			CMailAccount alice = account("alice", 2);
			message(folderOf("alice", "inbox"), "20240101000A1-00000000.imap", "hello");
			File.WriteAllLines(Path.Combine(folderOf("alice", "inbox"), "imapindex.dat"), new[] { "20240101000A1,0,4" });
			message(folderOf("alice", "Work"), "7.imap", "plan");
			File.WriteAllLines(Path.Combine(folderOf("alice", "Work"), "imapindex.dat"), new[] { "7,0,24" });
			message(folderOf("alice", "~junk"), "8.imap", "spam");
			MerakMailSrvProvider p = provider();
			string zip = backup(p, alice);
			CMailAccount bob = account("bob", 2);
			message(folderOf("bob", "inbox"), "1.imap", "old");
			File.WriteAllLines(Path.Combine(folderOf("bob", "inbox"), "imapindex.dat"), new[] { "1,0,4" });

			StringDictionary restored = restore(p, zip, bob);
			p.RegisterRestoredMessages(bob, restored);

			Assert.Empty(Directory.GetFiles(folderOf("bob"), "imapindex.dat", SearchOption.AllDirectories));
			Assert.True(File.Exists(folderOf("bob", "inbox", "20240101000A1-00000000.imap")));
			Assert.True(File.Exists(folderOf("bob", "Work", "7.imap")));
			Assert.True(File.Exists(folderOf("bob", "~junk", "8.imap")));
			// The server indexes each folder again when the IMAP login of RegisterRestoredMessages
			// selects it (unflagged); the provider then writes the restored flags into that index.
			foreach (string folder in new[] { "inbox", "Work", "~junk" })
			{
				File.WriteAllLines(Path.Combine(folderOf("bob", folder), "imapindex.dat"),
					Directory.GetFiles(folderOf("bob", folder)).Select(f => Path.GetFileNameWithoutExtension(f).Split('-')[0] + ",0,0"));
				call(p, "doSaveImapFlags", folderOf("bob", folder), restored);
			}
			Assert.Equal(new[] { "Work|\\Answered \\Draft|plan", "inbox|\\Seen|hello", "inbox||old", "junk||spam" }, dumped(backup(p, bob)));
		}

		// The same message restored again is skipped; another body under its UID replaces it; a
		// message without UID gets the next free name of the server's form.
		[Fact]
		public void RestoreSkipsDuplicatesAndNamesMessagesWithoutUid()
		{
			CMailAccount alice = account("alice", 2);
			message(folderOf("alice", "inbox"), "5.imap", "five");
			MerakMailSrvProvider p = provider();
			string zip = backup(p, alice);
			CMailAccount bob = account("bob", 0);
			message(folderOf("bob"), "5.tmp", "five");
			DateTime written = new DateTime(2020, 1, 1, 0, 0, 0, DateTimeKind.Utc);
			File.SetLastWriteTimeUtc(folderOf("bob", "5.tmp"), written);

			restore(p, zip, bob);
			Assert.Equal(written, File.GetLastWriteTimeUtc(folderOf("bob", "5.tmp")));

			File.WriteAllText(folderOf("bob", "5.tmp"), body("changed"));
			restore(p, zip, bob);
			Assert.Equal(body("five"), File.ReadAllText(folderOf("bob", "5.tmp")));

			MailMessage noUid = new MailMessage(null) { BodyContent = System.Text.Encoding.ASCII.GetBytes(body("new")) };
			call(p, "DoRestoreMessage", bob, noUid, new MailBackupReader(zip));
			Assert.Matches("^" + DateTime.Today.ToString("yyyyMMdd") + "[0-9]{8}$", noUid.UID);
			Assert.Equal(body("new"), File.ReadAllText(folderOf("bob", noUid.UID + ".tmp")));
		}

		[Fact]
		public void AFolderOutsideTheMailboxIsRefused()
		{
			CMailAccount alice = account("alice", 2);
			MailMessage escaping = new MailMessage("1") { BodyContent = System.Text.Encoding.ASCII.GetBytes(body("x")) };
			escaping.SetFolderName("../bob", "/");

			Assert.Throws<MailSrvProviderAccounException>(() => call(provider(), "DoRestoreMessage", alice, escaping, null));
			Assert.False(Directory.Exists(folderOf("bob")));
		}

		// Merak's index marks: 2 flagged, 4 seen, 8 draft, 16 answered, 32 deleted, 64 and 128 its
		// two MDN marks; bit 1 is not read. The first line of a UID counts, a line without a number is
		// skipped, and each line of a UID is rewritten with the restored flags in the same marks.
		[Fact]
		public void IndexMarksAreReadAndWrittenTheSameWay()
		{
			CMailAccount alice = account("alice", 0);
			foreach (string name in new[] { "a", "b", "c", "d" })
				message(folderOf("alice"), name + ".tmp", name);
			File.WriteAllLines(Path.Combine(folderOf("alice"), "imapindex.dat"), new[] { "a,0,255", "b,0,x", "b,0,8", "c,0,1", "c,0,4", "d,0" });
			MerakMailSrvProvider p = provider();

			Assert.Equal(new[] { "|\\Draft|b", "|\\Seen \\Answered \\Flagged \\Draft \\Deleted $MDNSent|a", "||c", "||d" }, dumped(backup(p, alice)));

			StringDictionary flags = new StringDictionary { { "a", "\\Seen $MDNSent" }, { "b", "\\Answered \\Deleted" } };
			call(p, "doSaveImapFlags", folderOf("alice"), flags);
			Assert.Equal(new[] { "a,0,68", "b,0,48", "b,0,48", "c,0,1", "c,0,4", "d,0" }, File.ReadAllLines(Path.Combine(folderOf("alice"), "imapindex.dat")));
		}
	}
}
