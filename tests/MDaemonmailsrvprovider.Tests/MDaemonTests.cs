using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Runtime.ExceptionServices;
using System.Runtime.Serialization;
using System.Text;
using System.Xml;
using ICSharpCode.SharpZipLib.Zip;
using MailMsgMigrMng;
using ProviderTests;
using Xunit;

namespace MDaemonmailsrvprovider.Tests
{
	public class MDaemonTests
	{
		readonly string Root = Path.Combine(Path.GetTempPath(), "mdaemon-" + Guid.NewGuid().ToString("N"));
		static readonly CMailAccount Alice = new CMailAccount("alice", "secret", "example.com");

		static string body(string subject)
		{
			return "From: sender@example.net\r\nSubject: " + subject + "\r\n\r\nBody of " + subject + "\r\n";
		}

		void message(string folder, string name, string subject)
		{
			Directory.CreateDirectory(Path.Combine(Root, folder));
			File.WriteAllText(Path.Combine(Root, folder, name), body(subject));
		}

		/// <summary>A folder's Imap.mrk: leading bytes (its header), then a 36-byte record a message
		/// (its file name, zero-ended, and the flag byte at 23).</summary>
		void marks(string folder, int leading, params Tuple<string, byte>[] records)
		{
			List<byte> bytes = new List<byte>(new byte[leading]);
			foreach (var record in records)
			{
				byte[] entry = new byte[36];
				Encoding.ASCII.GetBytes(record.Item1).CopyTo(entry, 0);
				entry[23] = record.Item2;
				bytes.AddRange(entry);
			}
			File.WriteAllBytes(Path.Combine(Root, folder, "Imap.mrk"), bytes.ToArray());
		}

		/// <summary>
		/// Backs up the mailbox folder as DoBackupMessages does once the server has named it (the
		/// server's user object is a COM object, which Mono can't create; so is the provider's
		/// constructor): gives the dump's messages as "folder|flags|subject", sorted, and the counts.
		/// </summary>
		List<string> backup(out int msgCount, out int errCount)
		{
			MDaemonsrvprovider p = (MDaemonsrvprovider)FormatterServices.GetUninitializedObject(typeof(MDaemonsrvprovider));
			string zip = Path.Combine(Root, "dump.zip");
			object[] args = { Alice, null, null, Root, 0, 0 };
			ProviderDumps.Backup(zip, Alice, writer =>
			{
				args[2] = writer;
				try
				{
					typeof(MDaemonsrvprovider).GetMethod("loadMessages", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(p, args);
				}
				catch (TargetInvocationException e)
				{
					ExceptionDispatchInfo.Capture(e.InnerException).Throw();
				}
			});
			msgCount = (int)args[4];
			errCount = (int)args[5];
			return ProviderDumps.Dumped(zip);
		}

		[Fact]
		public void BacksUpTheInboxAndItsFoldersWithTheirMarks()
		{
			message("", "md5000000000000001.msg", "hello");
			message("", "md5000000000000002.msg", "unmarked");
			marks("", 8, Tuple.Create("md5000000000000001.msg", (byte)2));
			message("Work.IMAP", "md5000000000000003.msg", "plan");
			marks("Work.IMAP", 8, Tuple.Create("md5000000000000003.msg", (byte)(8 | 16)));
			message(Path.Combine("Work.IMAP", "Old.IMAP"), "md5000000000000004.msg", "old");
			message("notes", "md5000000000000005.msg", "not a mail folder");

			int msgCount, errCount;
			Assert.Equal(new[] { "INBOX/Work.IMAP/Old.IMAP||old", "INBOX/Work.IMAP|\\Answered \\Flagged|plan", "INBOX|\\Seen|hello", "INBOX||unmarked" },
				backup(out msgCount, out errCount));
			Assert.Equal(4, msgCount);
			Assert.Equal(0, errCount);
		}

		// Records are read from the end in whole 36-byte steps (bytes before them are skipped); the
		// first record of a name counts, names match in any case; bits 2, 8, 16, 32 are seen,
		// answered, flagged, draft, other bits are dropped.
		[Fact]
		public void MarkRecordsAndBits()
		{
			message("", "md5000000000000001.msg", "all");
			message("", "MD5000000000000002.msg", "twice");
			message("", "md5000000000000003.msg", "other bits");
			marks("", 10, Tuple.Create("md5000000000000001.msg", (byte)0xFF), Tuple.Create("md5000000000000002.MSG", (byte)32),
				Tuple.Create("md5000000000000002.msg", (byte)2), Tuple.Create("md5000000000000003.msg", (byte)(1 | 4 | 64 | 128)));

			int msgCount, errCount;
			Assert.Equal(new[] { "INBOX|\\Draft|twice", "INBOX|\\Seen \\Answered \\Flagged \\Draft|all", "INBOX||other bits" },
				backup(out msgCount, out errCount));
		}

		// A message that can't be read (held by the server) is counted as an error; the others are
		// still backed up.
		[Fact]
		public void AnUnreadableMessageIsCountedAndTheRestGoOn()
		{
			message("", "md5000000000000001.msg", "kept");
			message("", "md5000000000000002.msg", "locked");
			message("Work.IMAP", "md5000000000000003.msg", "kept too");

			int msgCount, errCount;
			using (new FileStream(Path.Combine(Root, "md5000000000000002.msg"), FileMode.Open, FileAccess.ReadWrite, FileShare.None))
				Assert.Equal(new[] { "INBOX/Work.IMAP||kept too", "INBOX||kept" }, backup(out msgCount, out errCount));
			Assert.Equal(3, msgCount);
			Assert.Equal(1, errCount);
		}
	}
}
