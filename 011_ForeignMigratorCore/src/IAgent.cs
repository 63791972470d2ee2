using System;

namespace ForeignMigratorCore
{
    /// <summary>
    /// A platform's agent on the source host: reports the panel's accounts and makes their dump.
    /// </summary>
    public interface IAgent
    {
        bool Initialize(MigrationParameters param);
        DumpDescription InitializeDump(DumpDescription dumpDesc);
        DumpDescription PrepareDump(DumpDescription dumpDesc, string selectedAccounts);

        string PlatformID
        {
            get;
        }
        Version AgentVersion
        {
            get;
        }

        string GetQuickInfoXml();
        string GetIPAddressesXml(string selectedAccounts);

        AgentStatus Status
        {
            get;
        }
    }

    public enum AgentStatus
    {
        Ready,
        Prepairing,
        DumpReady
    }
}
