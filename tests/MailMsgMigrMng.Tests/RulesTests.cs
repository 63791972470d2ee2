/*
 * Checks three rules of the mail migrator library through its public surface. Message flags
 * convert to and from their IMAP text form. Folder names store their levels so they can be written
 * back out with any server's separator. The static config reader fills the provider settings and
 * account list from XML. The collection attribute puts these tests in the same serial group as the
 * other mail tests, because that config is static.
 */
using System;
using System.IO;
using Xunit;

namespace MailMsgMigrMng.Tests
{
	[Collection("mail migrator")]
	public class RulesTests
	{
		[Fact]
		public void FlagsTextGoesBothWays()
		{
			MailMessage message = new MailMessage("1");
			message.MailMessageFlags = CIMAP4MailMessageFlags.Forwarded | CIMAP4MailMessageFlags.Seen | CIMAP4MailMessageFlags.Flagged;
			// Flags are bits, so the order they were set in is lost; the converter writes the
			// system flags first and the keyword last.
			Assert.Equal("\\Seen \\Flagged $Forwarded", message.MailMessageFlagsToString());

			// Any order and case; unknown flags are left out.
			Assert.Equal(CIMAP4MailMessageFlags.Seen | CIMAP4MailMessageFlags.Draft | CIMAP4MailMessageFlags.MDNSent,
				MailMessage.GetMailMessageFlagsFromString("$mdnsent \\Recent \\DRAFT \\seen"));
			Assert.Equal(string.Empty, new MailMessage("2").MailMessageFlagsToString());
		}

		[Fact]
		public void FolderNamesKeepTheirLevelsAcrossDelimiters()
		{
			MailMessage message = new MailMessage("1");
			message.SetFolderName("Inbox/Work/2024", "/");
			// Each level break is stored as the placeholder token, and GetFolderName swaps it for
			// whichever delimiter is asked for.
			Assert.Equal("Inbox<?FolderDelimiter?>Work<?FolderDelimiter?>2024", message.FolderName);
			Assert.Equal("Inbox.Work.2024", message.GetFolderName("."));

			// With no delimiter argument the backslash splits the levels, as the next line's
			// two-level result shows.
			message.SetFolderName("Sent\\Old");
			Assert.Equal("Sent/Old", message.GetFolderName("/"));
			Assert.Equal(string.Empty, new MailMessage("2").GetFolderName("."));
		}

		[Fact]
		public void MailConfigReadsTheAccountsAfterTheProviders()
		{
			string accounts = Path.GetTempFileName();
			File.WriteAllText(accounts, "<Accounts><Account Name=\"from-file\" Pwd=\"\" /></Accounts>");
			try
			{
				MailMigratorConfig.ReadConfig("<MailMigrator><Providers backupProvider=\"IMAP4\" ImapSendDelay=\"-5\" /><Accounts><Account Name=\"inline\" Pwd=\"\" /></Accounts></MailMigrator>");
				Assert.Equal("IMAP4", MailMigratorConfig.DefaultBackupProvider);
				Assert.Null(MailMigratorConfig.DefaultRestoreProvider);
				// A negative send delay comes back as 0.
				Assert.Equal(0, MailMigratorConfig.ImapSendDelay);
				Assert.Contains("inline", MailMigratorConfig.Accounts);

				// The second read takes its accounts from the file named by fromFile instead of
				// inline XML. The finally block deletes that file even when an assertion fails.
				MailMigratorConfig.ReadConfig("<MailMigrator><Accounts fromFile=\"" + accounts + "\" /></MailMigrator>");
				Assert.Contains("from-file", MailMigratorConfig.Accounts);
			}
			finally
			{
				File.Delete(accounts);
			}
		}
	}
}
