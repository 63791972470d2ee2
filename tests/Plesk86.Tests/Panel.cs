using System;
using System.IO;
using Microsoft.Win32;
using MySqlConnector;

namespace Plesk86.Tests
{
	/// <summary>
	/// A Plesk 8.6 server as far as it can be had here: the panel's registry key in Mono's
	/// file-backed registry of this run, its root folder with admin/bin, and a psa database of its
	/// own on MariaDB (PSA_DB_HOST, PSA_DB_PORT, PSA_DB_USER, PSA_DB_PASSWORD, PSA86_DB_NAME).
	/// </summary>
	static class Panel
	{
		public const string ConfigKey = @"SOFTWARE\Zalnotor\PSA Config\Config";
		public static readonly string Root = Path.Combine(Path.GetTempPath(), "plesk86-" + Guid.NewGuid().ToString("N"));
		static bool databaseMade;

		static Panel()
		{
			// Set before the registry is first read in this process.
			Directory.CreateDirectory(Path.Combine(Root, "registry"));
			Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(Root, "registry"));
		}

		static string Env(string name, string fallback)
		{
			string value = Environment.GetEnvironmentVariable(name);
			return string.IsNullOrEmpty(value) ? fallback : value;
		}

		public static string ProductRoot { get { return Path.Combine(Root, "plesk"); } }

		public static void Remove()
		{
			Registry.LocalMachine.DeleteSubKeyTree(@"SOFTWARE\Zalnotor", false);
		}

		/// <summary>The panel's key with its root folder and where its psa database is.</summary>
		public static void Install()
		{
			Directory.CreateDirectory(Path.Combine(ProductRoot, "admin", "bin"));
			using (RegistryKey key = Registry.LocalMachine.CreateSubKey(ConfigKey))
			{
				key.SetValue("PRODUCT_ROOT_D", ProductRoot);
				key.SetValue("PSA_DB_HOST", Env("PSA_DB_HOST", "127.0.0.1"));
				key.SetValue("PSA_DB_PORT", int.Parse(Env("PSA_DB_PORT", "3306")));
				key.SetValue("PSA_DB_NAME", Env("PSA86_DB_NAME", "psa_86"));
				key.SetValue("PSA_DB_LOGIN", Env("PSA_DB_USER", "psa"));
				key.SetValue("PSA_DB_PASSWORD", Env("PSA_DB_PASSWORD", "psa"));
			}
			if (!databaseMade)
			{
				MakeDatabase();
				databaseMade = true;
			}
		}

		// Two clients: alice (alice.test, shop.test; 10.0.0.1 shared and 10.0.0.2 exclusive in her
		// pool) and bob (bob.test on 10.0.0.1, an IP not in his pool). sys_user 6 belongs to no
		// domain; alice.test's FTP user is listed twice.
		const string Schema = @"
CREATE TABLE clients (id INT PRIMARY KEY, login VARCHAR(64));
CREATE TABLE domains (id INT PRIMARY KEY, name VARCHAR(255), cl_id INT);
CREATE TABLE sys_users (id INT PRIMARY KEY, login VARCHAR(64));
CREATE TABLE hosting (dom_id INT, sys_user_id INT, ip_address_id INT);
CREATE TABLE web_users (dom_id INT, sys_user_id INT);
CREATE TABLE ftp_users (dom_id INT, sys_user_id INT);
CREATE TABLE fpse_users (dom_id INT, sys_user_id INT);
CREATE TABLE IP_Addresses (id INT PRIMARY KEY, ip_address VARCHAR(39));
CREATE TABLE ip_pool (cl_id INT, ip_address_id INT, type VARCHAR(16));
INSERT INTO clients VALUES (1, 'alice'), (2, 'bob');
INSERT INTO domains VALUES (1, 'alice.test', 1), (2, 'shop.test', 1), (3, 'bob.test', 2);
INSERT INTO sys_users VALUES (1, 'alice'), (2, 'alice_web'), (3, 'alice_ftp'), (4, 'shop'), (5, 'bob'), (6, 'orphan'), (7, 'bob_fp');
INSERT INTO hosting VALUES (1, 1, 1), (2, 4, 2), (3, 5, 1);
INSERT INTO web_users VALUES (1, 2);
INSERT INTO ftp_users VALUES (1, 3), (1, 3);
INSERT INTO fpse_users VALUES (3, 7);
INSERT INTO IP_Addresses VALUES (1, '10.0.0.1'), (2, '10.0.0.2');
INSERT INTO ip_pool VALUES (1, 1, 'shared'), (1, 2, 'exclusive');";

		static void MakeDatabase()
		{
			string name = Env("PSA86_DB_NAME", "psa_86");
			MySqlConnectionStringBuilder builder = new MySqlConnectionStringBuilder();
			builder.Server = Env("PSA_DB_HOST", "127.0.0.1");
			builder.Port = uint.Parse(Env("PSA_DB_PORT", "3306"));
			builder.UserID = Env("PSA_DB_USER", "psa");
			builder.Password = Env("PSA_DB_PASSWORD", "psa");
			using (MySqlConnection connection = new MySqlConnection(builder.ConnectionString))
			{
				connection.Open();
				string sql = string.Format("DROP DATABASE IF EXISTS `{0}`; CREATE DATABASE `{0}`; USE `{0}`;", name) + Schema;
				using (MySqlCommand command = new MySqlCommand(sql, connection))
					command.ExecuteNonQuery();
			}
		}
	}
}
