using System;
using Microsoft.Win32;
using MySqlConnector;

namespace psaobsolete
{
	/// <summary>
	/// The panel as its database access sees it, one per process: the psa database's connection
	/// values are read from the panel's registry key when the instance is first asked for.
	/// </summary>
	public class psa
	{
		private const string ConfigKeyRoot = @"SOFTWARE\Zalnotor\PSA Config\Config";

		private static psa m_instance;
		private readonly string m_connectionString;

		private psa(string connectionString)
		{
			m_connectionString = connectionString;
		}

		/// <summary>
		/// Throws when the panel's key is missing; a failed read is not kept, so a later call reads
		/// the registry again.
		/// </summary>
		public static psa getInstance()
		{
			lock (typeof(psa))
			{
				if (m_instance == null)
					m_instance = new psa(readConnectionString());
				return m_instance;
			}
		}

		internal string ConnectionString
		{
			get { return m_connectionString; }
		}

		/// <summary>
		/// Values PSA_DB_HOST, PSA_DB_PORT, PSA_DB_NAME, PSA_DB_LOGIN and PSA_DB_PASSWORD of the
		/// panel's config key; a missing port leaves MySQL's default.
		/// </summary>
		private static string readConnectionString()
		{
			using (RegistryKey key = Registry.LocalMachine.OpenSubKey(ConfigKeyRoot))
			{
				if (key == null)
					throw new InvalidOperationException("Plesk configuration not found: " + ConfigKeyRoot);

				MySqlConnectionStringBuilder builder = new MySqlConnectionStringBuilder();
				builder.Server = (string)key.GetValue("PSA_DB_HOST");
				object port = key.GetValue("PSA_DB_PORT");
				if (port != null)
					builder.Port = Convert.ToUInt32(port);
				builder.Database = (string)key.GetValue("PSA_DB_NAME");
				builder.UserID = (string)key.GetValue("PSA_DB_LOGIN");
				builder.Password = (string)key.GetValue("PSA_DB_PASSWORD");
				return builder.ConnectionString;
			}
		}
	}
}
