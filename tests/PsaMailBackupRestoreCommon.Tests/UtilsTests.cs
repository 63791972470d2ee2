/*
 * Tests helpers shared by the mail backup and restore programs: converting account XML, reading
 * account XML from the console, finding the panel's mail provider in the registry, and starting
 * the log files. The registry, the console and the logger are process-wide, so the class runs in
 * its own serial collection. Its static constructor gives Mono's registry a fresh temporary folder
 * before the first test touches it. The registry tests delete the panel key first, so each case
 * starts from nothing.
 */
using System;
using System.IO;
using System.Linq;
using Microsoft.Win32;
using Xunit;
using MigratorLogger = ForeignMigratorCore.Logger.Logger;

namespace PsaMailBackupRestoreCommon.Tests
{
	// The registry, the console and the logger are static.
	[Collection("mail programs' common")]
	public class UtilsTests
	{
		static readonly string Root = Path.Combine(Path.GetTempPath(), "psamail-common-" + Guid.NewGuid().ToString("N"));

		static UtilsTests()
		{
			// Mono's machine registry lives in files under this folder; set before the registry is first read.
			Directory.CreateDirectory(Path.Combine(Root, "registry"));
			Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(Root, "registry"));
		}

		[Fact]
		public void AccountInfoTakesEachAccountsDomain()
		{
			string converted = Utils.ConvertAccountInfo(
				"<psamail_user_info><Account Name=\"outside\" Pwd=\"x\" /><Accounts>" +
				"<Domain Name=\"old.example.com\" StoredName=\"new.example.com\"><Account Name=\"alice\" Pwd=\"a\" /></Domain>" +
				"<Account Name=\"nodomain\" Pwd=\"x\" />" +
				"<Domain Name=\"example.org\"><Account Name=\"bob\" Pwd=\"b\" /></Domain></Accounts></psamail_user_info>");

			// Only accounts inside Domain elements are kept. Each one takes its domain as Domain
			// and the StoredName, when present, as StoredDomain; Account elements outside a Domain
			// are dropped.
			Assert.EndsWith("<Accounts><Account Name=\"alice\" Pwd=\"a\" Domain=\"old.example.com\" StoredDomain=\"new.example.com\" />" +
				"<Account Name=\"bob\" Pwd=\"b\" Domain=\"example.org\" /></Accounts>", converted);
		}

		[Fact]
		public void AccountsFromTheConsoleEndWithTheirRootElement()
		{
			// Console.In is saved and put back in finally, so later tests read the real console.
			TextReader input = Console.In;
			try
			{
				Console.SetIn(new StringReader("  <Accounts>\n <Domain Name=\"example.com\">\n  <Account Name=\"alice\" Pwd=\"a\"/>\n </Domain>\n</Accounts>\nnot read\n"));
				// Reading stops at the closing root tag, so the line after it is never read. The
				// whitespace between lines is dropped, while each element stays as written.
				Assert.Equal("<Accounts><Domain Name=\"example.com\"><Account Name=\"alice\" Pwd=\"a\"/></Domain></Accounts>", Utils.ReadXmlFromConsole());

				// Input that ends before the document does is an error.
				Console.SetIn(new StringReader("<Accounts>\n"));
				Assert.ThrowsAny<Exception>(() => Utils.ReadXmlFromConsole());
			}
			finally
			{
				Console.SetIn(input);
			}
		}

		[Theory]
		[InlineData(@"C:\Program Files\Plesk\admin\bin\mailenableprov.dll", "MailEnable")]
		[InlineData(@"C:\Program Files\Plesk\admin\bin\hmailprov.dll", "hMail4")]
		[InlineData(@"C:\Program Files\Plesk\admin\bin\other.dll", "")]
		[InlineData(null, "")]
		public void ThePanelsMailProviderNamesTheProvider(string providerDll, string provider)
		{
			// Passing false makes a missing key no error, so the first case can run on a fresh
			// registry.
			Registry.LocalMachine.DeleteSubKeyTree(@"SOFTWARE\PLESK", false);
			using (RegistryKey config = Registry.LocalMachine.CreateSubKey(@"SOFTWARE\PLESK\PSA Config\Config"))
			{
				if (providerDll != null)
					config.SetValue("MAIL_PROVIDERW_DLL", providerDll);
			}
			// The provider name depends only on the DLL's file name; an unknown DLL, or no value
			// at all, gives an empty string.
			Assert.Equal(provider, Utils.GetMailProviderInfoFromPlesk());
		}

		// hMail4's login comes from the panel's database: without a panel the program stops.
		[Fact]
		public void HMail4WithoutThePanelFails()
		{
			Registry.LocalMachine.DeleteSubKeyTree(@"SOFTWARE\PLESK", false);
			// Asking for this provider with no panel key in the registry raises
			// ApplicationException.
			Assert.Contains("Plesk not found", Assert.Throws<ApplicationException>(() => Utils.SetMailProviderInfoFromPlesk("hMail4")).Message);
		}

		[Fact]
		public void LoggersStartFreshFilesAndKeepThePreviousOnes()
		{
			string logs = Path.Combine(Root, "logs");
			Directory.CreateDirectory(logs);
			File.WriteAllText(Path.Combine(logs, "PSAMail.log"), "previous run\n");
			// LogDirectory is set before InitLoggers, because InitLoggers opens the log files in
			// that folder.
			Utils.LogDirectory = logs;

			Utils.InitLoggers();
			MigratorLogger.Admin("admin entry");
			MigratorLogger.Warning("warning entry", "its details");

			string kept = Directory.GetFiles(logs, "PSAMail_*").Single();
			// The previous PSAMail.log is renamed with a time-stamped name and a [1] counter and
			// keeps its content, while a new PSAMail.log starts for this run.
			Assert.Matches(@"PSAMail_\d{4}_\d\d_\d\d_\d\d\[1\]\.log$", kept);
			Assert.Equal("previous run\n", File.ReadAllText(kept));
			Assert.EndsWith(" : admin entry", File.ReadAllText(Path.Combine(logs, "PSAMail.log")).TrimEnd());
			// Warnings go to the technical text log with their details in parentheses, and to the
			// XML log as Message and Details elements; admin entries go to the plain log.
			Assert.EndsWith("Warning: warning entry ( its details )", File.ReadAllText(Path.Combine(logs, "PSAMail.tech.log")).TrimEnd());
			Assert.Contains("<Message>warning entry</Message><Details>its details</Details>", File.ReadAllText(Path.Combine(logs, "PSAMail.tech.xml")));
		}
	}
}
