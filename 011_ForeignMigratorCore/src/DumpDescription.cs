using System;
using System.Collections.Generic;

namespace ForeignMigratorCore
{
    /// <summary>
    /// What a dump is and where it lies; serializable, so it passes between application domains.
    /// </summary>
    [Serializable]
    public class DumpDescription
    {
        public string m_PlatformID;
        public MigrationParameters m_MigrationParameters;

        public string m_RemoteNativeDumpDirectory;
        public string m_LocalNativeDumpFileName;
        /// <summary>Dump files, relative to m_RemoteNativeDumpDirectory.</summary>
        public List<string> RemoteFileList;

        public string m_FormatID;
        public Version m_FormatVersion;

        /// <summary>Content is fetched later through m_ConnectionParameters, not put into the dump.</summary>
        public bool m_DeferredContentMode;
        public ConnectionParameters m_ConnectionParameters;

        public bool m_MssqlNativeBackupModeSupported;
        public string m_mysqlDumpBinaryPath;
        public string m_RegisteredDbServersInfo;

        public DumpDescription(string platformId, MigrationParameters parameters)
        {
            m_PlatformID = platformId;
            m_MigrationParameters = parameters;
        }
    }
}
