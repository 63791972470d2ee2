using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Runtime.ExceptionServices;
using hMail3mailsrvprovider;
using hMail4mailsrvprovider;
using hMailmailsrvprovider;
using MailMsgMigrMng;
using Microsoft.Win32;
using Xunit;

namespace hMailmailsrvprovider.Tests
{
	// The registry and the provider registry are static. The database tests need MariaDB
	// (PSA_DB_HOST/PORT/USER/PASSWORD, default 127.0.0.1:3306 psa/psa; the user may create
	// databases psa_*), as .ci/services/mariadb.sh starts it.
	[Collection("hmail")]
	public class hMailTests
	{
		static readonly string Host = Environment.GetEnvironmentVariable("PSA_DB_HOST") ?? "127.0.0.1";
		static readonly uint Port = uint.Parse(Environment.GetEnvironmentVariable("PSA_DB_PORT") ?? "3306");
		static readonly string User = Environment.GetEnvironmentVariable("PSA_DB_USER") ?? "psa";
		static readonly string Password = Environment.GetEnvironmentVariable("PSA_DB_PASSWORD") ?? "psa";
		static readonly string Root = Path.Combine(Path.GetTempPath(), "hmail-" + Guid.NewGuid().ToString("N"));

		static hMailTests()
		{
			// Mono's registry lives in files under this folder; set before the registry is first read.
			Directory.CreateDirectory(Path.Combine(Root, "registry"));
			Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(Root, "registry"));
		}

		static object call(object target, string method, params object[] args)
		{
			try
			{
				return typeof(hMailsrvprovider).GetMethod(method, BindingFlags.NonPublic | BindingFlags.Instance, null, args.Select(a => a.GetType()).ToArray(), null).Invoke(target, args);
			}
			catch (TargetInvocationException e)
			{
				ExceptionDispatchInfo.Capture(e.InnerException).Throw();
				throw;
			}
		}

		/// <summary>A database of its own holding the given tables and rows.</summary>
		static string database(params string[] statements)
		{
			string name = "psa_hmail_" + Guid.NewGuid().ToString("N").Substring(0, 12);
			using (var connection = new MySqlConnector.MySqlConnection(string.Format("Server={0};Port={1};User ID={2};Password={3}", Host, Port, User, Password)))
			{
				connection.Open();
				foreach (string statement in new[] { "CREATE DATABASE " + name, "USE " + name }.Concat(statements))
					using (var command = new MySqlConnector.MySqlCommand(statement, connection))
						command.ExecuteNonQuery();
			}
			return name;
		}

		/// <summary>
		/// Reads the account's folders and message flags from the database as the backup does. The
		/// connection is the one the provider builds from hMailServer.INI's [Database] section for a
		/// MySQL server (the INI is read through kernel32, Windows only); the account is the server's
		/// COM object, of which the query takes the ID.
		/// </summary>
		static List<string> flags(string database, int accountId, out List<string> folders)
		{
			hMail4srvprovider provider = new hMail4srvprovider();
			MySqlClient.MySqlConnection connection = new MySqlClient.MySqlConnection();
			connection.ConnectionParameters = new MySqlClient.MySqlConnectionParameters { host = Host, port = Port, database = database, user = User, password = Password };
			connection.Open();
			typeof(hMailsrvprovider).GetField("m_connection", BindingFlags.NonPublic | BindingFlags.Instance).SetValue(provider, connection);
			Hashtable imapFolders = new Hashtable(), imapFlags = new Hashtable();
			try
			{
				call(provider, "loadMessageFlags", new { ID = accountId }, imapFolders, imapFlags);
			}
			finally
			{
				provider.CloseObjects();
				using (var admin = new MySqlConnector.MySqlConnection(string.Format("Server={0};Port={1};User ID={2};Password={3}", Host, Port, User, Password)))
				{
					admin.Open();
					new MySqlConnector.MySqlCommand("DROP DATABASE " + database, admin).ExecuteNonQuery();
				}
			}
			folders = imapFolders.Keys.Cast<int>().OrderBy(id => id).Select(id => id + ":" + imapFolders[id]).ToList();
			return imapFlags.Keys.Cast<int>().OrderBy(id => id).Select(id =>
			{
				object imap = imapFlags[id];
				return string.Format("{0}:{1}:{2}", id, imap.GetType().GetField("ImapFolderId").GetValue(imap), new MailMessage(null) { MailMessageFlags = (CIMAP4MailMessageFlags)imap.GetType().GetField("ImapFlags").GetValue(imap) }.MailMessageFlagsToString());
			}).ToList();
		}

		[Fact]
		public void TheAccountsFoldersAndFlagsComeFromTheDatabase()
		{
			string db = database(
				"CREATE TABLE hm_imapfolders (folderid INT, folderaccountid INT, folderparentid INT, foldername VARCHAR(255))",
				"CREATE TABLE hm_messages (messageid INT, messageaccountid INT, messagefolderid INT, messagefilename VARCHAR(255), " +
					"messageflagseen TINYINT, messageflagdeleted TINYINT, messageflaganswered TINYINT, messageflagflagged TINYINT, messageflagdraft TINYINT)",
				"INSERT INTO hm_imapfolders VALUES (1, 7, -1, 'INBOX'), (6, 7, 1, 'Work'), (3, 7, 6, 'Projects'), (4, 7, -1, 'Sent'), (5, 8, -1, 'INBOX')",
				"INSERT INTO hm_messages VALUES (10, 7, 1, 'a.eml', 1, 0, 0, 0, 0), (11, 7, 3, 'b.eml', 0, 1, 1, 1, 0), (12, 7, 4, 'c.eml', 1, 0, 0, 0, 1), (13, 8, 5, 'd.eml', 1, 1, 1, 1, 1)");

			List<string> folders;
			Assert.Equal(new[] { "10:1:\\Seen", "11:3:\\Answered \\Flagged", "12:4:\\Seen \\Draft" }, flags(db, 7, out folders));
			// Work (6) may get its path before its child Projects (3) does; Projects still names each
			// ancestor once.
			Assert.Equal(new[] { "1:INBOX", "3:INBOX\\Work\\Projects", "4:Sent", "6:INBOX\\Work" }, folders);
		}

		// An older database without the folder table and with fewer flag columns: the flags it has
		// are still read, the messages keep no folder.
		[Fact]
		public void FlagsAreReadWithoutTheFolderTableAndMissingColumns()
		{
			string db = database(
				"CREATE TABLE hm_messages (messageid INT, messageaccountid INT, messagefolderid INT, messageflagseen TINYINT)",
				"INSERT INTO hm_messages VALUES (10, 7, 1, 1), (11, 7, 1, 0)");

			List<string> folders;
			Assert.Equal(new[] { "10:1:\\Seen", "11:1:" }, flags(db, 7, out folders));
			Assert.Empty(folders);
		}

		/// <summary>
		/// Registers the server's COM class as the registry names it, with its binary under
		/// Root/name/bin (spelt as hMail4 looks for its ini there: Mono's file names are case-sensitive).
		/// </summary>
		static string server(string name)
		{
			string home = Path.Combine(Root, name);
			using (RegistryKey key = Registry.ClassesRoot.CreateSubKey(@"hMailServer.Application\CLSID"))
				key.SetValue(null, "{" + name + "}");
			using (RegistryKey key = Registry.ClassesRoot.CreateSubKey(@"CLSID\{" + name + @"}\LocalServer32"))
				key.SetValue(null, "\"" + Path.Combine(home, "bin", "hMailServer.exe") + "\"");
			Directory.CreateDirectory(Path.Combine(home, "bin"));
			return home;
		}

		// The data folder is Data beside the server's Bin folder, or the one hMailServer.ini's
		// [Directories] section names when it exists; a missing one is a server error.
		[Fact]
		public void TheDataFolderComesFromTheRegistryAndTheIni()
		{
			string home = server("plain");
			Assert.Throws<MailSrvProviderServerException>(() => call(new hMail4srvprovider(), "getDataPath"));
			Directory.CreateDirectory(Path.Combine(home, "Data"));
			Assert.Equal(Path.Combine(home, "Data"), call(new hMail4srvprovider(), "getDataPath"));

			home = server("ini");
			Directory.CreateDirectory(Path.Combine(home, "Data"));
			Directory.CreateDirectory(Path.Combine(Root, "store"));
			File.WriteAllText(Path.Combine(home, "bin", "hMailServer.ini"), "[Database]\r\nDataFolder=" + Path.Combine(Root, "missing") + "\r\n[Directories]\r\nProgramFolder=" + home + "\r\nDataFolder=" + Path.Combine(Root, "missing") + "\r\nDataFolder=" + Path.Combine(Root, "store") + "\r\n");
			Assert.Equal(Path.Combine(Root, "store"), call(new hMail4srvprovider(), "getDataPath"));
		}

		// Both load from the programs' folder; without their server they are not available, so the
		// panel's hMail is taken as hMail4 (PsaMailBackupRestoreCommon); each backs up, restores and
		// checks accounts.
		[Fact]
		public void BothProvidersLoadAndAreUnavailableWithoutTheirServer()
		{
			// The test's own folder (the runner may run each assembly from a copy of its own).
			MailSrvProvider.LoadMailProviders(AppDomain.CurrentDomain.BaseDirectory, true);

			foreach (string id in new[] { "hMail3", "hMail4" })
			{
				MailSrvProvider provider = MailSrvProvider.GetProvider(id, false);
				Assert.False(provider.Available);
				Assert.True(provider.CanBackupMessages && provider.CanRestoreMessages && provider.CanCheckAccount);
				Assert.Null(MailSrvProvider.GetProvider(id, true));
			}
			Assert.IsType<hMail3srvprovider>(MailSrvProvider.GetProvider("hMail3", false));
		}
	}
}
