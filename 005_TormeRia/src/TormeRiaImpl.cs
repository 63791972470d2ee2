/*
 * Implements a migration agent whose calls must come in order. Initialize stores the parameters,
 * creates the shared quick-info object and sets the status to Ready. PrepareDump then builds the
 * dump objects on that quick-info object and lets the writer fill in the caller's dump
 * description, with the status moving from Prepairing to DumpReady. InitializeDump only stamps a
 * fixed format identity onto a description. The XML getters read from the same quick-info object,
 * so they also need Initialize to have run.
 */
using System;
using System.Reflection;
using CyteVo86;
using CyteVoMigratorCore;

namespace TormeRia
{
    public class TormeRiaImpl : ForeignMigratorCore.IAgent
    {
        #region Fields
        /// <summary>
        /// Reported by Status; it stays at the enum's default value until Initialize sets it to
        /// Ready.
        /// </summary>
        private ForeignMigratorCore.AgentStatus m_status;
        private ForeignMigratorCore.MigrationParameters m_migrParams;
        /// <summary>
        /// Shared by both dump objects and both XML getters; only Initialize assigns it.
        /// </summary>
        private CyteVo86.AgentQuickInfo m_agentQuickInfo;
        private CyteVo86.CyteVoDump m_backupDump;
        private CyteVoMigratorCore.DumpWriter m_dumpWriter;
        #endregion

        #region Private methods

        private void initQuickInfoEngine()
        {
            m_agentQuickInfo = new CyteVo86.AgentQuickInfo();
        }

        private void initDumpEngine()
        {
            // Both objects receive the same quick-info instance, which is still null if Initialize
            // has not run.
            m_backupDump = new CyteVoDump(m_agentQuickInfo);
            m_dumpWriter = new CyteVoMigratorCore.DumpWriter(m_agentQuickInfo,
                                                                  m_backupDump);
        }
        #endregion

        #region Public methods

        public TormeRiaImpl()
        {
            // Runs before any interface call can reach the instance.
            PsaUtils.InitBackup();
        }

        public ForeignMigratorCore.DumpDescription InitializeDump(ForeignMigratorCore.DumpDescription dumpDesc)
        {
            if (dumpDesc == null)
            {
                throw new ArgumentNullException("dumpDesc");
            }   

            // The caller's object is changed in place and that same object is returned.
            dumpDesc.m_FormatID = "{944A0D9D-3A02-41d3-8DE8-15F9839A4CD7}";
            dumpDesc.m_FormatVersion = new Version(8, 6, 0);
            dumpDesc.m_LocalNativeDumpFileName = "psaDump.zip";

            ForeignMigratorCore.Logger.Logger.Debug(String.Format("TormeRiaImpl::InitializeDump. FormatID ({0}), FormatVersion ({1})",
                dumpDesc.m_FormatID,
                dumpDesc.m_FormatVersion));

            return dumpDesc;
        }

        public Version AgentVersion
        {
            // Read from the assembly containing this class, so it is separate from the 8.6.0
            // format version set in InitializeDump.
            get { return GetType().Assembly.GetName().Version; }
        }

        public ForeignMigratorCore.DumpDescription PrepareDump(ForeignMigratorCore.DumpDescription dumpDesc, string selectedAccounts)
        {
            if (dumpDesc == null)
            {
                throw new ArgumentNullException("dumpDesc");
            }

            ForeignMigratorCore.Logger.Logger.Debug(String.Format("TormeRiaImpl::PrepareDump selectedAccounts = {0}", selectedAccounts));

            // If GetDump throws, Status keeps reporting Prepairing, because DumpReady is set only
            // after it returns.
            m_status = ForeignMigratorCore.AgentStatus.Prepairing;
           
            // Every PrepareDump call replaces the dump objects with new ones.
            initDumpEngine();

            // The reference returned by the writer replaces the caller's description, and that is
            // what PrepareDump hands back.
            dumpDesc = m_dumpWriter.GetDump(dumpDesc, selectedAccounts);


            m_status = ForeignMigratorCore.AgentStatus.DumpReady;

            ForeignMigratorCore.Logger.Logger.Debug("TormeRiaImpl::PrepareDump finished");
            return dumpDesc;
        }

        public string PlatformID { get { return "{6350B4FD-A56E-4d26-A860-18F2B78DB5DA}"; } }
        
        public bool Initialize(ForeignMigratorCore.MigrationParameters param)
        {

            if (param == null)
            {
                throw new ArgumentNullException("param");
            }
            
            ForeignMigratorCore.Logger.Logger.Debug("TormeRiaImpl::Initialize");

            m_migrParams = param;

            initQuickInfoEngine();
  
            m_status = ForeignMigratorCore.AgentStatus.Ready;

            // The result is true on every path; a null param throws instead of returning false.
            return true;
        }

        public ForeignMigratorCore.AgentStatus Status
        {
            get { return m_status; }
        }

        public string GetQuickInfoXml()
        {
            ForeignMigratorCore.Logger.Logger.Debug("TormeRiaImpl::GetQuickInfoXml");
           
            return m_agentQuickInfo.GetQuickInfoXml();
        }

        public string GetIPAddressesXml(string selectedAccounts)
        {
            ForeignMigratorCore.Logger.Logger.Debug("TormeRiaImpl::GetIPAddressesXml");
            // The account selection is passed through unchanged.
            return m_agentQuickInfo.GetIPAddressesXml(selectedAccounts); 
        }
       
        #endregion
    }
}
