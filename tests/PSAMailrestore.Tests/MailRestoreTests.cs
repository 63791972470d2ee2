/*
 * Runs the backup program and then the restore program against the shared IMAP test server, and
 * checks what arrives. The round-trip test backs up two source accounts whose account file gives
 * the target domain as StoredName. It restores the zip into the target accounts and compares
 * folders, subjects and flags. The theory checks two argument errors. accountFile writes one
 * domain with the two fixed accounts t1 and t2, adding StoredName only when one is given.
 */
using System;
using System.IO;
using MailKit;
using MailMsgMigrMng.Tests;
using PSAMailbackup.Tests;
using Xunit;

namespace PSAMailrestore.Tests
{
	[Collection("mail migrator")]
	public class MailRestoreTests
	{
		static readonly string Root = Dovecot.TempFolder("psamailrestore");

		static string accountFile(string domain, string storedName)
		{
			string path = Path.Combine(Root, Guid.NewGuid().ToString("N") + ".xml");
			File.WriteAllText(path, string.Format("<Accounts><Domain Name=\"{0}\"{1}><Account Name=\"t1\" Pwd=\"{2}\" /><Account Name=\"t2\" Pwd=\"{2}\" /></Domain></Accounts>",
				domain, storedName == null ? "" : " StoredName=\"" + storedName + "\"", Dovecot.Password));
			return path;
		}

		[Fact]
		public void RestoresABackupIntoOtherAccountsAndDeletesIt()
		{
			// All four accounts are emptied first, because the server is shared with the other
			// mail tests.
			Dovecot.Clear("t1@source.example.com", "t2@source.example.com", "t1@target.example.com", "t2@target.example.com");
			Dovecot.Append("t1@source.example.com", "INBOX", "hello", MessageFlags.Seen | MessageFlags.Answered);
			Dovecot.Append("t1@source.example.com", "Lists/Dev", "digest", MessageFlags.None, "$MDNSent");
			Dovecot.Append("t2@source.example.com", "Sent", "reply", MessageFlags.Seen | MessageFlags.Flagged);
			string zip = Path.Combine(Root, "dump.zip");
			MailProgram backup = MailProgram.Run("033_PSAMailbackup", Dovecot.MailConfig("IMAP4"), null, Root,
				"--provider=IMAP4", "--account-file=" + accountFile("source.example.com", "target.example.com"), "--dump-file=" + zip);
			Assert.True(backup.ExitCode == 0, backup.Output);

			MailProgram restore = MailProgram.Run("034_PSAMailrestore", Dovecot.MailConfig("IMAP4"), null, Root,
				"--account-file=" + accountFile("target.example.com", null), "--dump-file=" + zip, "--deletedump");

			Assert.True(restore.ExitCode == 0, restore.Output);
			// The keyword $MDNSent and the nested folder come through along with the system flags.
			Assert.Equal(new[] { "INBOX: hello [\\Seen \\Answered]", "Lists/Dev: digest [$MDNSent]" }, Dovecot.Read("t1@target.example.com"));
			Assert.Equal(Dovecot.Read("t2@source.example.com"), Dovecot.Read("t2@target.example.com"));
			// --deletedump removes the zip once the restore succeeds.
			Assert.False(File.Exists(zip));
		}

		[Theory]
		[InlineData("--dump-file=missing.zip", "Error:Dump file '{0}' does not exist.")]
		[InlineData("--dump=folder", "Error:PSAMailRestore utility doesn't support restore from extracted mail content.")]
		public void WrongArgumentsEndWithTheProgramsErrorAndExitCode(string args, string said)
		{
			MailProgram run = MailProgram.Run("034_PSAMailrestore", null, null, Root, args);

			Assert.Equal(255, run.ExitCode);
			// The expected text names the dump file resolved against Root, which Run makes the
			// program's working folder.
			Assert.Contains(string.Format(said, Path.Combine(Root, "missing.zip")), run.Output);
		}
	}
}
