/*
 * Tests the MySqlPsafactory implementation of the panel's database factory against a throwaway
 * database. PsaDatabase is the class fixture. Its constructor creates a uniquely named database
 * and loads psa.sql into it, Factory loads the implementation the way the factory itself does and
 * points its settings at that database, and Dispose drops the database. Settings live in Mono's
 * registry, so the tests share one collection, and the fixture gives that registry a temporary
 * folder when none is set. PsafactoryLoading reaches the factory's private loading method by
 * reflection.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Reflection;
using MySqlConnector;
using psacommon;
using PsaFactoryMySql;
using Xunit;

namespace PsaFactory.Tests
{
    /// <summary>
    /// A database of this run loaded from tests/psa.sql on the MariaDB that .ci/services/mariadb.sh
    /// starts (PSA_DB_HOST, PSA_DB_PORT, PSA_DB_USER, PSA_DB_PASSWORD; loopback defaults).
    /// </summary>
    public class PsaDatabase : IDisposable
    {
        public static readonly string Host = Environment.GetEnvironmentVariable("PSA_DB_HOST") ?? "127.0.0.1";
        public static readonly int Port = int.Parse(Environment.GetEnvironmentVariable("PSA_DB_PORT") ?? "3306");
        public static readonly string Login = Environment.GetEnvironmentVariable("PSA_DB_USER") ?? "psa";
        public static readonly string Password = Environment.GetEnvironmentVariable("PSA_DB_PASSWORD") ?? "psa";
        /// <summary>
        /// Twelve hex characters of a GUID give each fixture its own database name, so repeated
        /// runs on one server don't collide.
        /// </summary>
        public readonly string Name = "psa_factory_" + Guid.NewGuid().ToString("N").Substring(0, 12);

        public PsaDatabase()
        {
            // The folder is set only when nothing set it earlier, so a registry folder already
            // chosen for this process is kept.
            if (Environment.GetEnvironmentVariable("MONO_REGISTRY_PATH") == null) {
                string registry = Path.Combine(Path.GetTempPath(), "psafactory-" + Guid.NewGuid().ToString("N"));
                Directory.CreateDirectory(registry);
                Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", registry);
            }
            string sql = null;
            // Walks up from the base directory until psa.sql is found. If it never is, sql stays
            // null and the concatenation below treats it as an empty string.
            for (DirectoryInfo dir = new DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory); sql == null && dir != null; dir = dir.Parent)
                if (File.Exists(Path.Combine(dir.FullName, "psa.sql")))
                    sql = File.ReadAllText(Path.Combine(dir.FullName, "psa.sql"));
            using (IPSADatabase server = new MySqlPsafactory().newMySqlDatabase(Host, Login, Password, Port))
                server.execute("CREATE DATABASE " + Name + "; USE " + Name + "; " + sql);
        }

        /// <summary>The factory as Psafactory loads it from the work folder, pointed at this database.</summary>
        public Psafactory Factory()
        {
            Psafactory factory = PsafactoryLoading.LoadFromFile(Path.Combine(PsafactoryLoading.WorkFolder, "PsaFactoryMySql.dll"));
            factory.setConfig("PSA_DB_HOST", Host);
            factory.set_ConfigDWORD("PSA_DB_PORT", Port);
            factory.setConfig("PSA_DB_NAME", Name);
            factory.setConfig("PSA_DB_LOGIN", Login);
            // Only the password goes through EncryptPassword before it is stored; host, name and
            // login are stored as they are.
            factory.setConfig("PSA_DB_PASSWORD", factory.EncryptPassword(Password));
            return factory;
        }

        public void Dispose()
        {
            using (IPSADatabase server = new MySqlPsafactory().newMySqlDatabase(Host, Login, Password, Port))
                server.execute("DROP DATABASE " + Name);
        }
    }

    /// <summary>Tests that share Mono's registry.</summary>
    [CollectionDefinition("panel registry")]
    public class PanelRegistry
    {
    }

    public static class PsafactoryLoading
    {
        /// <summary>The build's folder, which holds PsaFactory.dll and its implementation (xunit runs shadow copies).</summary>
        public static readonly string WorkFolder = AppDomain.CurrentDomain.BaseDirectory;

        /// <summary>Psafactory's own loading of one file (private; the version lookup before it can't run under Mono).</summary>
        public static Psafactory LoadFromFile(string file)
        {
            MethodInfo load = typeof(Psafactory).GetMethod("loadPsaFactoryFromFile", BindingFlags.NonPublic | BindingFlags.Static);
            // The method is static, so Invoke is given a null target.
            return (Psafactory)load.Invoke(null, new object[] { file });
        }
    }

    [Collection("panel registry")]
    public class MySqlPsafactoryTests : IClassFixture<PsaDatabase>
    {
        readonly PsaDatabase m_database;

        public MySqlPsafactoryTests(PsaDatabase database)
        {
            m_database = database;
        }

        [Fact]
        public void FilesWithoutAFactoryGiveNothingAndTheImplementationIsCreated()
        {
            // The name starts with PsaFactory and ends in .dll, so it looks like a factory file
            // while holding plain text.
            string notAnAssembly = Path.Combine(Path.GetTempPath(), "PsaFactory" + Guid.NewGuid().ToString("N") + ".dll");
            File.WriteAllText(notAnAssembly, "not an assembly");
            try {
                Assert.Null(PsafactoryLoading.LoadFromFile(notAnAssembly));
                // The base factory assembly yields null; only an assembly that holds an
                // implementation produces a factory.
                Assert.Null(PsafactoryLoading.LoadFromFile(Path.Combine(PsafactoryLoading.WorkFolder, "PsaFactory.dll")));
                Assert.IsType<MySqlPsafactory>(PsafactoryLoading.LoadFromFile(Path.Combine(PsafactoryLoading.WorkFolder, "PsaFactoryMySql.dll")));
            } finally {
                File.Delete(notAnAssembly);
            }
        }

        [Fact]
        public void QueryWalksTheRowsOfThePsaDatabase()
        {
            // Each test takes a fresh factory and disposes its connection, so no connection stays
            // open between tests.
            using (IPSADatabase db = m_database.Factory().db) {
                List<string> seen = new List<string>();
                // OnQuery passes each query's SQL text to its subscribers; recording them lets the
                // test check that exactly one call was made.
                db.OnQuery += seen.Add;
                // The mail domains as 031's capability info asks for them.
                string sql = "SELECT DISTINCT domains.name, COUNT(mail.id) AS Boxes FROM domains INNER JOIN mail ON domains.id = mail.dom_id GROUP BY domains.name ORDER BY domains.name";
                using (IPSARecordset rs = db.query(sql)) {
                    Assert.Equal(new[] { sql }, seen);
                    Assert.Equal(2, rs.Count);
                    Assert.Equal(2, rs.columnCount);
                    Assert.Equal("Boxes", rs.getColumnName(1));
                    // Before the first next() there is no current row, so indexing throws
                    // InvalidOperationException.
                    Assert.Throws<InvalidOperationException>(() => rs[0]);
                    Assert.True(rs.next());
                    Assert.Equal("example.com", rs[0]);
                    // Column names are matched without regard to case, and values come back as
                    // strings, so a count of 2 reads "2".
                    Assert.Equal("2", rs.getItemByName("boxes"));
                    Assert.True(rs.next());
                    Assert.Equal("example.net", rs.getItem(0));
                    Assert.Equal("1", rs.getItemByName("Boxes"));
                    // An unknown column name throws IndexOutOfRangeException rather than returning
                    // null.
                    Assert.Throws<IndexOutOfRangeException>(() => rs.getItemByName("missing"));
                    Assert.False(rs.next());
                    // Once past the last row, next() keeps returning false.
                    Assert.False(rs.next());
                }
            }
        }

        [Fact]
        public void NullAndEmptyItemsAreToldApart()
        {
            using (IPSADatabase db = m_database.Factory().db)
            using (IPSARecordset rs = db.query("SELECT NULL AS n, '' AS e, 'x' AS v, 0 AS z")) {
                Assert.True(rs.next());
                // SQL NULL reads as null and counts as both null and empty. An empty string is
                // empty but not null, and a numeric 0 reads as "0", which is not empty.
                Assert.Null(rs[0]);
                Assert.True(rs.isNull(0));
                Assert.True(rs.isEmpty(0));
                Assert.Equal("", rs[1]);
                Assert.False(rs.isNull(1));
                Assert.True(rs.isEmpty(1));
                Assert.False(rs.isNull(2));
                Assert.False(rs.isEmpty(2));
                Assert.Equal("0", rs[3]);
                Assert.False(rs.isEmpty(3));
            }
        }

        [Fact]
        public void EscapedValuesComeBackUnchanged()
        {
            // The value mixes quotes, backslashes, LIKE wildcards, a line break, a NUL and a 0x1A
            // character, so the round trip covers every kind of character that SQL string escaping
            // deals with.
            string value = "O'Brien \"x\" C:\\dir\\ 100%_ a\r\nb\0c\x1a";
            using (IPSADatabase db = m_database.Factory().db) {
                // Escaping uses backslashes, so a single quote becomes \'.
                Assert.Equal("O\\'Brien", db.escapeValue("O'Brien"));
                using (IPSARecordset rs = db.query("SELECT '" + db.escapeValue(value) + "'")) {
                    Assert.True(rs.next());
                    Assert.Equal(value, rs[0]);
                }
            }
        }

        [Fact]
        public void GetParamReadsTheMiscTable()
        {
            Psafactory factory = m_database.Factory();
            using (IPSADatabase db = factory.db) {
                // The hMail administrator's password as 003 reads it.
                Assert.Equal("hmail-secret", db.getParam("hmail_password"));
                Assert.Null(db.getParam("no_such_param"));
                // A name carrying quotes is matched literally and finds nothing.
                Assert.Null(db.getParam("x' OR '1'='1"));

                List<string> executed = new List<string>();
                db.OnSqlExec += executed.Add;
                // The doubled quote is SQL's own escape, and OnSqlExec receives the statement text
                // exactly as it was given.
                db.execute("INSERT INTO misc (param, val) VALUES ('psafactory_test', 'it''s')");
                Assert.Equal(new[] { "INSERT INTO misc (param, val) VALUES ('psafactory_test', 'it''s')" }, executed);
                // The stored value comes back with the doubled quote undone.
                Assert.Equal("it's", db.getParam("psafactory_test"));
            }
        }

        [Fact]
        public void NewMySqlDatabaseOpensAnotherServerWithItsOwnLogin()
        {
            Psafactory factory = m_database.Factory();
            // As 031 reads a database server's max_allowed_packet.
            using (IPSADatabase server = factory.newMySqlDatabase(PsaDatabase.Host, PsaDatabase.Login, factory.DecryptPassword(PsaDatabase.Password), PsaDatabase.Port))
            using (IPSARecordset rs = server.query("SHOW VARIABLES LIKE 'max_allowed_packet'")) {
                Assert.True(server.isMySqlProvider);
                Assert.True(rs.next());
                Assert.True(long.Parse(rs[1]) > 0);
            }
            // A wrong password surfaces as the MySqlConnector library's MySqlException, not as a
            // wrapped exception.
            Assert.Throws<MySqlException>(() => factory.newMySqlDatabase(PsaDatabase.Host, PsaDatabase.Login, "wrong", PsaDatabase.Port));
        }

        [Fact]
        public void ConfigIsThePanelKeyThatPSAConfigReads()
        {
            Psafactory factory = m_database.Factory();
            // setConfig returns the value it stored, and PSAConfig reads that same value back.
            Assert.Equal("/srv/vhosts", factory.setConfig("HTTPD_VHOSTS_D", "/srv/vhosts"));
            Assert.Equal("/srv/vhosts", PSAConfig.VHostsRootDirectory);
            factory.set_ConfigDWORD("MaxSpamThreads", 4);
            Assert.Equal(4, PSAConfig.MaxSpamThreads);
            Assert.Equal(4, factory.get_ConfigDWORD("MaxSpamThreads"));
            // A value set with set_ConfigDWORD reads back as text through getConfig. A name that
            // is not set gives null as text and 0 as a DWORD.
            Assert.Equal("4", factory.getConfig("MaxSpamThreads"));
            Assert.Null(factory.getConfig("NoSuchValue"));
            Assert.Equal(0, factory.get_ConfigDWORD("NoSuchValue"));
        }
    }
}
