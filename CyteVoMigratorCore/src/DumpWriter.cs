using System;
using System.Collections;
using System.IO;
using ForeignMigratorCore;
using ForeignMigratorCore.Logger;
using psabackup;

namespace CyteVoMigratorCore
{
    /// <summary>
    /// Dumps the accounts of a selection (the quick info XML's form) into the dump's remote native
    /// folder through a panel version's IBackupDump.
    /// </summary>
    public class DumpWriter
    {
        private readonly AgentQuickInfo m_agentQuickInfo;
        private readonly IBackupDump m_backupDump;

        public DumpWriter(AgentQuickInfo agentQuickInfo, IBackupDump backupDump)
        {
            m_agentQuickInfo = agentQuickInfo;
            m_backupDump = backupDump;
        }

        /// <summary>
        /// The folder is created when missing; the server's settings are dumped when the selection
        /// holds a server element.
        /// </summary>
        public DumpDescription GetDump(DumpDescription dumpDesc, string selectedAccounts)
        {
            string backupDir = dumpDesc.m_RemoteNativeDumpDirectory;
            if (string.IsNullOrEmpty(backupDir))
                throw new ArgumentNullException("dumpDesc.m_RemoteNativeDumpDirectory");
            Directory.CreateDirectory(backupDir);

            ArrayList clients, domains;
            BackupSettings backupSettings = new BackupSettings();
            backupSettings.DumpServerInfo = m_agentQuickInfo.ParseSelectedAccounts(selectedAccounts, out clients, out domains);

            m_backupDump.PreProcessDump(backupDir);
            string archive = m_backupDump.DumpSelected(backupDir, clients, domains, backupSettings);
            m_backupDump.PostProcessDump(backupDir);

            Logger.Debug(string.Format("DumpWriter::GetDump archive ({0})", archive));
            return dumpDesc;
        }
    }
}
