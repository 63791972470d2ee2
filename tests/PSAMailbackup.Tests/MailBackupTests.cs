/*
 * Runs the built backup program end to end under Mono and checks the zip it writes. One test lays
 * out a registry-configured mailbox store on disk, one backs up accounts held on the shared IMAP
 * test server, and a theory checks argument errors. The static constructor points Mono's
 * file-backed registry at a temporary folder before any test reads it. accountFile builds the
 * account XML the program takes, and entries lists the archive it produces, sorted ordinally so
 * comparisons don't depend on zip order.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using ICSharpCode.SharpZipLib.Zip;
using IMailmailsrvprovider.Tests;
using MailKit;
using MailMsgMigrMng.Tests;
using Microsoft.Win32;
using Xunit;

namespace PSAMailbackup.Tests
{
	// The registry is static, and the Dovecot accounts are shared with the other mail tests.
	[Collection("mail migrator")]
	public class MailBackupTests
	{
		/// <summary>
		/// A temporary folder shared by every test in this class; the registry, account files, zips
		/// and logs all go under it.
		/// </summary>
		static readonly string Root = Dovecot.TempFolder("psamailbackup");
		static readonly string Registry_ = Path.Combine(Root, "registry");

		static MailBackupTests()
		{
			// Mono's machine registry lives in files under this folder; the program reads the same.
			Directory.CreateDirectory(Registry_);
			// This sets the variable only for the test process; the registry test passes the same
			// value to the child process through Run's environment argument.
			Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Registry_);
		}

		/// <summary>
		/// Writes a file holding one Domain element, adding StoredName only when storedName is not
		/// null. Every account gets the shared test password, so names a and b become two Account
		/// elements under that Domain.
		/// </summary>
		static string accountFile(string domain, string storedName, params string[] names)
		{
			string path = Path.Combine(Root, Guid.NewGuid().ToString("N") + ".xml");
			File.WriteAllText(path, string.Format("<Accounts><Domain Name=\"{0}\"{1}>{2}</Domain></Accounts>", domain,
				storedName == null ? "" : " StoredName=\"" + storedName + "\"",
				string.Concat(names.Select(n => "<Account Name=\"" + n + "\" Pwd=\"" + Dovecot.Password + "\" />"))));
			return path;
		}

		static List<string> entries(string zip)
		{
			using (ZipFile archive = new ZipFile(zip))
				return archive.Cast<ZipEntry>().Select(e => e.Name).OrderBy(n => n, StringComparer.Ordinal).ToList();
		}

		[Fact]
		public void BacksUpTwoImailAccountsIntoAZip()
		{
			string top = Path.Combine(Root, "imail");
			using (RegistryKey domain = Registry.LocalMachine.CreateSubKey(@"SOFTWARE\Ipswitch\IMail\Domains\imail.example.com"))
			{
				domain.SetValue("TopDir", top);
				// TopDir is the folder under which the mailboxes below are created.
				domain.SetValue("Flags", 0, RegistryValueKind.DWord);
			}
			IMailMailbox.Mailbox(Path.Combine(top, "users", "alice"), Tuple.Create(1u, 1, "for alice"));
			// This message sits in a subfolder, yet the expected entries list it as the account's
			// first message in the zip.
			IMailMailbox.Mailbox(Path.Combine(top, "users", "bob", "Old"), Tuple.Create(2u, 0, "for bob"));
			string zip = Path.Combine(Root, "imail.zip");

			MailProgram run = MailProgram.Run("033_PSAMailbackup", null, new Dictionary<string, string> { { "MONO_REGISTRY_PATH", Registry_ } }, Root,
				"--provider=IMail", "--account-file=" + accountFile("imail.example.com", null, "alice", "bob"), "--dump-file=" + zip, "--logpath=logs");

			// The program's output is the failure message, so a bad exit code shows what it
			// printed.
			Assert.True(run.ExitCode == 0, run.Output);
			Assert.Equal(new[] { "MailMigrator.xml", "alice@imail.example.com/Msg1.msg", "bob@imail.example.com/Msg1.msg" }, entries(zip));
			Assert.Contains(" : MAIL_ACCOUNTS_DUMP_FINISHED", File.ReadAllText(Path.Combine(Root, "logs", "PSAMail.log")));
		}

		[Fact]
		public void BacksUpTwoDovecotAccountsThroughImap4WithProgressLines()
		{
			Dovecot.Clear("t1@backup.example.com", "t2@backup.example.com");
			Dovecot.Append("t1@backup.example.com", "INBOX", "one", MessageFlags.Seen);
			Dovecot.Append("t2@backup.example.com", "Sent", "two", MessageFlags.None);
			string zip = Path.Combine(Root, "imap.zip");

			// Here the provider settings come from the Mail.config written beside the program, not
			// from the registry.
			MailProgram run = MailProgram.Run("033_PSAMailbackup", Dovecot.MailConfig("IMAP4"), null, Root,
				"--provider=IMAP4", "--formatoutput", "--account-file=" + accountFile("backup.example.com", null, "t1", "t2"), "--dump-file=" + zip);

			Assert.True(run.ExitCode == 0, run.Output);
			Assert.Equal(new[] { "MailMigrator.xml", "t1@backup.example.com/Msg1.msg", "t2@backup.example.com/Msg1.msg" }, entries(zip));
			// With --formatoutput the program prints task start and end markers, each followed by
			// a line holding only a dot.
			Assert.Contains("TaskStart:Backup of t1@backup.example.com\n.\n", run.Output);
			Assert.Contains("TaskEnd:Backup of t2@backup.example.com\n.\n", run.Output);
		}

		[Theory]
		[InlineData("--help", "Usage:")]
		[InlineData("--account-file=missing.xml --dump-file=x.zip", "Error:Could not find file")]
		[InlineData("--account-file=missing.xml", "Error:Dump file name is not specified. Please specify --dump-file option.")]
		public void WrongArgumentsEndWithTheProgramsErrorAndExitCode(string args, string said)
		{
			MailProgram run = MailProgram.Run("033_PSAMailbackup", null, null, Root, args);

			// Every bad argument set, --help included, ends with exit code 255 and the quoted text
			// somewhere in the combined output.
			Assert.Equal(255, run.ExitCode);
			Assert.Contains(said, run.Output);
		}
	}
}
