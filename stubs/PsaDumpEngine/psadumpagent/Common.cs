// Stand-in for the panel's dump engine (psadumpagent): the dump's settings, the panel's folders and
// the exception for messages that are no failure.
using System;
using System.Collections.Generic;
using psacommon;

namespace psadumpagent
{
    /// <summary>
    /// A message for the user that is no failure of the dump: DumpEnv.onError logs it as a warning.
    /// </summary>
    public class InformationalException : Exception
    {
        public InformationalException(string message)
            : base(message)
        {
        }
    }

    public static class CommonEnv
    {
        /// <summary>
        /// The panel's install folder, from its registry key.
        /// </summary>
        public static string RootDir
        {
            get { return PSAConfig.ProductRootDirectory; }
        }
    }

    public enum DumpMsSqlFormat
    {
        Native,
        NativeWithPax,
    }

    public enum DumpConfigurationMode
    {
        AllConfiguration,
        PlanAndSubscriptionOnly,
    }

    /// <summary>
    /// What to dump and where. Resellers and Clients are null until selected; Domains starts empty.
    /// </summary>
    public class DumpParams
    {
        public bool MigrationMode;
        public bool ConfigurationOnly;
        public bool ForConflicts;
        public bool DumpAll;
        public bool DumpLicense;
        public int m_verboseLevel;
        public string m_sessionPath;
        public string m_repositoryUrl;
        public string m_backupProfileName;
        public string m_backupProfileId;
        public bool m_deferredContentMode;
        public string m_deferredContentAgentUrl;
        public string m_deferredContentAgentLogin;
        public string m_deferredContentAgentPassword;
        public string m_deferredContentTransport;
        public DumpMsSqlFormat m_msSqlDumpFormat;
        public string m_mysqlDumpBinaryPath;
        public bool m_dumpAdminInfo;
        public bool m_dumpServerInfo;
        public DumpConfigurationMode m_dumpConfigurationMode;
        public List<string> Resellers;
        public List<string> Clients;
        public List<string> Domains = new List<string>();
    }
}
