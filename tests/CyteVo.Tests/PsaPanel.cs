using System;
using System.Diagnostics;
using System.IO;
using System.Reflection;
using System.Xml;
using CyteVo;
using ForeignMigratorCore;
using PsaFactory;
using PsaFactoryMySql;
using Xunit;

namespace CyteVo.Tests
{
    /// <summary>
    /// The panel as 031's jobs read it: a psa database of this run loaded from tests/psa.sql on the
    /// MariaDB of .ci/services/mariadb.sh (PSA_DB_HOST, PSA_DB_PORT, PSA_DB_USER, PSA_DB_PASSWORD;
    /// loopback defaults), the panel's folder (the sites' content of panel/vhosts, and in bin the aps
    /// utility of panel/utilities) and its registry key pointing at both. The tests begin behind
    /// Psafactory.psa's version lookup, which can't run under Mono: Psafactory's own loading of
    /// PsaFactoryMySql.dll gives the implementation, put where Psafactory.psa keeps it.
    /// </summary>
    public class PsaPanel : IDisposable
    {
        public static readonly string Host = Environment.GetEnvironmentVariable("PSA_DB_HOST") ?? "127.0.0.1";
        public static readonly int Port = int.Parse(Environment.GetEnvironmentVariable("PSA_DB_PORT") ?? "3306");
        public static readonly string Login = Environment.GetEnvironmentVariable("PSA_DB_USER") ?? "psa";
        public static readonly string Password = Environment.GetEnvironmentVariable("PSA_DB_PASSWORD") ?? "psa";
        private static readonly FieldInfo s_psa = typeof(Psafactory).GetField("m_psa", BindingFlags.NonPublic | BindingFlags.Static);

        public readonly string Name = "psa_cytevo_" + Guid.NewGuid().ToString("N").Substring(0, 12);
        public readonly string Root = Path.Combine(Path.GetTempPath(), "cytevo-panel-" + Guid.NewGuid().ToString("N"));
        private readonly Psafactory m_factory;

        public PsaPanel()
        {
            string tests = AppDomain.CurrentDomain.BaseDirectory;
            while (!File.Exists(Path.Combine(tests, "psa.sql")))
                tests = Path.GetDirectoryName(tests.TrimEnd(Path.DirectorySeparatorChar));
            copy(Path.Combine(tests, "CyteVo.Tests", "panel", "vhosts"), Path.Combine(Root, "vhosts"));
            copy(Path.Combine(tests, "CyteVo.Tests", "panel", "utilities"), Path.Combine(Root, "bin"));
            File.Move(Path.Combine(Root, "bin", "aps.sh"), Path.Combine(Root, "bin", "aps.exe"));
            Process.Start("chmod", "+x \"" + Path.Combine(Root, "bin", "aps.exe") + "\"").WaitForExit();

            using (IPSADatabase server = new MySqlPsafactory().newMySqlDatabase(Host, Login, Password, Port))
            {
                server.execute("CREATE DATABASE " + Name + "; USE " + Name + "; " + File.ReadAllText(Path.Combine(tests, "psa.sql")));
                // The sites' folders are this panel's.
                server.execute("UPDATE " + Name + ".hosting SET www_root = REPLACE(REPLACE(www_root, 'C:\\\\Inetpub\\\\vhosts', '"
                    + server.escapeValue(Path.Combine(Root, "vhosts")) + "'), '\\\\', '/')");
            }

            if (Environment.GetEnvironmentVariable("MONO_REGISTRY_PATH") == null)
            {
                string registry = Path.Combine(Path.GetTempPath(), "cytevo-registry-" + Guid.NewGuid().ToString("N"));
                Directory.CreateDirectory(registry);
                Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", registry);
            }
            MethodInfo load = typeof(Psafactory).GetMethod("loadPsaFactoryFromFile", BindingFlags.NonPublic | BindingFlags.Static);
            m_factory = (Psafactory)load.Invoke(null, new object[] { Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "PsaFactoryMySql.dll") });
        }

        /// <summary>
        /// The panel's registry key (Mono reads one registry folder a process) and its factory as
        /// Psafactory.psa; Leave takes both away again.
        /// </summary>
        public void Enter()
        {
            m_factory.setConfig("PRODUCT_ROOT_D", Root);
            m_factory.setConfig("HTTPD_VHOSTS_D", Path.Combine(Root, "vhosts"));
            m_factory.setConfig("PSA_DB_HOST", Host);
            m_factory.set_ConfigDWORD("PSA_DB_PORT", Port);
            m_factory.setConfig("PSA_DB_NAME", Name);
            m_factory.setConfig("PSA_DB_LOGIN", Login);
            m_factory.setConfig("PSA_DB_PASSWORD", m_factory.EncryptPassword(Password));
            s_psa.SetValue(null, m_factory);
        }

        public void Leave()
        {
            s_psa.SetValue(null, null);
            Microsoft.Win32.Registry.LocalMachine.DeleteSubKeyTree(@"SOFTWARE\Zalnotor", false);
        }

        public void Execute(string sql)
        {
            using (IPSADatabase server = new MySqlPsafactory().newMySqlDatabase(Host, Login, Password, Port))
                server.execute("USE " + Name + "; " + sql);
        }

        /// <summary>Dumps the selection as the caller does, into a folder of its own; the dump's XML.</summary>
        public XmlDocument Dump(PsaInfoBase info, string selectedAccounts, out string folder)
        {
            folder = Path.Combine(Root, "dumps", Guid.NewGuid().ToString("N"));
            DumpDescription dumpDesc = new DumpDescription(null, new MigrationParameters());
            dumpDesc.m_RemoteNativeDumpDirectory = folder;
            Assert.Same(dumpDesc, info.Dump(dumpDesc, selectedAccounts));
            XmlDocument dump = new XmlDocument();
            dump.Load(Path.Combine(folder, "dump.xml"));
            return dump;
        }

        public void Dispose()
        {
            Leave();
            using (IPSADatabase server = new MySqlPsafactory().newMySqlDatabase(Host, Login, Password, Port))
                server.execute("DROP DATABASE " + Name);
            Directory.Delete(Root, true);
        }

        private static void copy(string from, string to)
        {
            Directory.CreateDirectory(to);
            foreach (string file in Directory.GetFiles(from))
                File.Copy(file, Path.Combine(to, Path.GetFileName(file)));
            foreach (string dir in Directory.GetDirectories(from))
                copy(dir, Path.Combine(to, Path.GetFileName(dir)));
        }
    }
}
