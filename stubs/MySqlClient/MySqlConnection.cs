// Stand-in for the MySQL client library the hMail provider names (namespace MySqlClient), which
// can't be had here: a connection set up from its parameters and used as an IDbConnection, handing
// on to MySqlConnector.
using System.Data;

namespace MySqlClient
{
	/// <summary>Where and as whom to connect.</summary>
	public class MySqlConnectionParameters
	{
		public string host;
		public uint port;
		public string database;
		public string user;
		public string password;
	}

	public class MySqlConnection : IDbConnection
	{
		readonly MySqlConnector.MySqlConnection m_connection = new MySqlConnector.MySqlConnection();

		public MySqlConnectionParameters ConnectionParameters { get; set; }

		/// <summary>Opens the connection that ConnectionParameters describe.</summary>
		public void Open()
		{
			MySqlConnector.MySqlConnectionStringBuilder builder = new MySqlConnector.MySqlConnectionStringBuilder();
			builder.Server = ConnectionParameters.host;
			builder.Port = ConnectionParameters.port;
			builder.Database = ConnectionParameters.database;
			builder.UserID = ConnectionParameters.user;
			builder.Password = ConnectionParameters.password;
			m_connection.ConnectionString = builder.ConnectionString;
			m_connection.Open();
		}

		public IDbCommand CreateCommand() { return m_connection.CreateCommand(); }
		public void Dispose() { m_connection.Dispose(); }
		public void Close() { m_connection.Close(); }
		public ConnectionState State { get { return m_connection.State; } }
		public string Database { get { return m_connection.Database; } }
		public int ConnectionTimeout { get { return m_connection.ConnectionTimeout; } }
		public string ConnectionString { get { return m_connection.ConnectionString; } set { m_connection.ConnectionString = value; } }
		public IDbTransaction BeginTransaction() { return m_connection.BeginTransaction(); }
		public IDbTransaction BeginTransaction(IsolationLevel il) { return m_connection.BeginTransaction(il); }
		public void ChangeDatabase(string databaseName) { m_connection.ChangeDatabase(databaseName); }
	}
}
