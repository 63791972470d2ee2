using System;
using System.Globalization;
using ixvarel;
using Microsoft.Win32;
using PsaFactory;
using psacommon;

namespace PsaFactoryMySql
{
    /// <summary>
    /// The panel over its MySQL psa database. Found by Psafactory in PsaFactoryMySql.dll (matches
    /// PsaFactory*.dll). Settings live in the panel's registry key, the one PSAConfig reads; the
    /// psa database's place and login are the values PSA_DB_HOST, PSA_DB_PORT (DWORD), PSA_DB_NAME,
    /// PSA_DB_LOGIN and PSA_DB_PASSWORD there.
    /// </summary>
    public class MySqlPsafactory : Psafactory
    {
        private IPSADatabase m_db = null;

        /// <summary>Opened on first use with the values in the panel's registry key.</summary>
        public override IPSADatabase db
        {
            get {
                if(m_db == null) {
                    int port = get_ConfigDWORD("PSA_DB_PORT");
                    m_db = new MySqlPSADatabase(getConfig("PSA_DB_HOST") ?? "localhost", port == 0 ? 3306 : port,
                        getConfig("PSA_DB_LOGIN"), DecryptPassword(getConfig("PSA_DB_PASSWORD")), getConfig("PSA_DB_NAME") ?? "psa");
                }
                return m_db;
            }
        }

        /// <summary>A connection to a MySQL server with no database chosen.</summary>
        public override IPSADatabase newMySqlDatabase(string mysqlHost, string mysqlLogin, string mysqlPassword, int mysqlPort)
        {
            return new MySqlPSADatabase(mysqlHost, mysqlPort, mysqlLogin, mysqlPassword, null);
        }

        /// <summary>Null when the key or the value is missing.</summary>
        public override string getConfig(string paramName)
        {
            using(RegistryKey key = Registry.LocalMachine.OpenSubKey(PanelConfig.KeyRoot)) {
                object value = key == null ? null : key.GetValue(paramName);
                return value == null ? null : Convert.ToString(value, CultureInfo.InvariantCulture);
            }
        }

        /// <summary>Returns the value written.</summary>
        public override string setConfig(string paramName, string value)
        {
            using(RegistryKey key = Registry.LocalMachine.CreateSubKey(PanelConfig.KeyRoot)) {
                key.SetValue(paramName, value);
            }
            return value;
        }

        /// <summary>0 when the key or the value is missing.</summary>
        public override int get_ConfigDWORD(string paramName)
        {
            using(RegistryKey key = Registry.LocalMachine.OpenSubKey(PanelConfig.KeyRoot)) {
                object value = key == null ? null : key.GetValue(paramName);
                return value == null ? 0 : Convert.ToInt32(value, CultureInfo.InvariantCulture);
            }
        }

        public override void set_ConfigDWORD(string paramName, int value)
        {
            using(RegistryKey key = Registry.LocalMachine.CreateSubKey(PanelConfig.KeyRoot)) {
                key.SetValue(paramName, value, RegistryValueKind.DWord);
            }
        }

        /// <summary>The panel's version as the migrator detects it.</summary>
        public override string BuildVersion
        {
            get {
                Version version = Config.getPSAVersion();
                return version == null ? null : version.ToString();
            }
        }

        /// <summary>The DWORD VPS in the panel's registry key, nonzero on a virtual server.</summary>
        public override bool isVps
        {
            get { return get_ConfigDWORD("VPS") != 0; }
        }

        /// <summary>The version the psa database's Components table holds, null for an unknown component.</summary>
        public override string ComponentVersionInfo(string compName)
        {
            return ((MySqlPSADatabase)db).queryValue("SELECT version FROM Components WHERE name = @value", compName);
        }

        /// <summary>True when the panel's registry names SpamAssassin's install folder.</summary>
        public override bool IsSpamAssassinInstalled
        {
            get {
                try {
                    return !string.IsNullOrEmpty(PSAConfig.SpamAssassinDirectory);
                } catch(Exception) {
                    return false;
                }
            }
        }

        /// <summary>
        /// The panel's password cipher is not in the code: passwords are kept and handed on as
        /// they are stored.
        /// </summary>
        public override string DecryptPassword(string password)
        {
            return password;
        }

        /// <summary>See DecryptPassword: the password is stored as given.</summary>
        public override string EncryptPassword(string password)
        {
            return password;
        }

        /// <summary>Opens PSAConfig's key name to this factory.</summary>
        private class PanelConfig : PSAConfig
        {
            internal static string KeyRoot
            {
                get { return ConfigKeyRoot; }
            }
        }
    }
}
