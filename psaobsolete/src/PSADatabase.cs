using System;
using System.Collections.Generic;
using System.Globalization;
using MySqlConnector;

namespace psaobsolete
{
	/// <summary>
	/// Access to the panel's psa database: rows of a query as strings (null for NULL).
	/// </summary>
	public abstract class PSADatabase : IDisposable
	{
		private static string m_jetTemporaryPath;

		/// <summary>
		/// Where the Jet engine of the panel's Access database keeps its temporary files. Only a
		/// Jet accessor reads it; the MySQL database makes none.
		/// </summary>
		public static void setJetTemporaryPath(string path)
		{
			m_jetTemporaryPath = path;
		}

		/// <summary>
		/// The values are bound to the parameters @p0, @p1, ... in their order.
		/// </summary>
		public abstract List<string[]> query(string sql, params object[] values);

		public abstract void Dispose();
	}

	/// <summary>
	/// The psa database on MySQL, over MySqlConnector; the connection opens when the object is made,
	/// with the values psa.getInstance() read.
	/// </summary>
	public class PSAMySQLDatabase : PSADatabase
	{
		private readonly MySqlConnection m_connection;

		public PSAMySQLDatabase()
		{
			m_connection = new MySqlConnection(psa.getInstance().ConnectionString);
			m_connection.Open();
		}

		public override List<string[]> query(string sql, params object[] values)
		{
			List<string[]> rows = new List<string[]>();
			using (MySqlCommand command = new MySqlCommand(sql, m_connection))
			{
				for (int i = 0; i < values.Length; i++)
					command.Parameters.AddWithValue("@p" + i, values[i]);
				using (MySqlDataReader reader = command.ExecuteReader())
				{
					while (reader.Read())
					{
						string[] row = new string[reader.FieldCount];
						for (int i = 0; i < row.Length; i++)
							row[i] = reader.IsDBNull(i) ? null : Convert.ToString(reader.GetValue(i), CultureInfo.InvariantCulture);
						rows.Add(row);
					}
				}
			}
			return rows;
		}

		public override void Dispose()
		{
			m_connection.Dispose();
		}
	}
}
