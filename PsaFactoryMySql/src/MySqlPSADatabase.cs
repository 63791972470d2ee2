using System;
using System.Text;
using MySqlConnector;
using PsaFactory;

namespace PsaFactoryMySql
{
    /// <summary>
    /// One open connection to a MySQL server. Column values keep MySQL's own text: tinyint stays a
    /// number and char(36) stays text.
    /// </summary>
    public class MySqlPSADatabase : IPSADatabase
    {
        private MySqlConnection m_connection;

        public event OnQueryEvent OnQuery;
        public event OnQueryEvent OnSqlExec;

        /// <summary>Connects at once; a null database leaves none chosen.</summary>
        public MySqlPSADatabase(string host, int port, string login, string password, string database)
        {
            MySqlConnectionStringBuilder builder = new MySqlConnectionStringBuilder();
            builder.Server = host;
            builder.Port = (uint)port;
            builder.UserID = login ?? string.Empty;
            builder.Password = password ?? string.Empty;
            if(database != null)
                builder.Database = database;
            builder.TreatTinyAsBoolean = false;
            builder.GuidFormat = MySqlGuidFormat.None;
            m_connection = new MySqlConnection(builder.ConnectionString);
            m_connection.Open();
        }

        /// <summary>The rows are read at once, so another query may run while they are walked.</summary>
        public IPSARecordset query(string sql)
        {
            if(OnQuery != null)
                OnQuery(sql);
            using(MySqlCommand command = new MySqlCommand(sql, m_connection))
            using(MySqlDataReader reader = command.ExecuteReader()) {
                return new MySqlPSARecordset(reader);
            }
        }

        public void execute(string sql)
        {
            if(OnSqlExec != null)
                OnSqlExec(sql);
            using(MySqlCommand command = new MySqlCommand(sql, m_connection)) {
                command.ExecuteNonQuery();
            }
        }

        /// <summary>The value of a parameter in the panel's misc table, null when it is not there.</summary>
        public string getParam(string paramName)
        {
            return queryValue("SELECT val FROM misc WHERE param = @value", paramName);
        }

        /// <summary>The first column of the first row of sql, given one value as @value.</summary>
        internal string queryValue(string sql, string value)
        {
            if(OnQuery != null)
                OnQuery(sql);
            using(MySqlCommand command = new MySqlCommand(sql, m_connection)) {
                command.Parameters.AddWithValue("@value", value);
                using(MySqlDataReader reader = command.ExecuteReader()) {
                    return reader.Read() ? MySqlPSARecordset.ToText(reader, 0) : null;
                }
            }
        }

        public string providerName
        {
            get { return "MySQL"; }
        }

        /// <summary>MySQL's string escapes, for a value put between quotes.</summary>
        public string escapeValue(string value)
        {
            if(value == null)
                return null;
            StringBuilder escaped = new StringBuilder(value.Length);
            foreach(char c in value) {
                switch(c) {
                    case '\0': escaped.Append("\\0"); break;
                    case '\n': escaped.Append("\\n"); break;
                    case '\r': escaped.Append("\\r"); break;
                    case '\x1a': escaped.Append("\\Z"); break;
                    case '\'': escaped.Append("\\'"); break;
                    case '"': escaped.Append("\\\""); break;
                    case '\\': escaped.Append("\\\\"); break;
                    default: escaped.Append(c); break;
                }
            }
            return escaped.ToString();
        }

        public bool isMySqlProvider
        {
            get { return true; }
        }

        public bool isMsSqlProvider
        {
            get { return false; }
        }

        public bool isJetProvider
        {
            get { return false; }
        }

        public void Dispose()
        {
            if(m_connection != null) {
                m_connection.Dispose();
                m_connection = null;
            }
        }
    }
}
