/*
 * Shared scout contract: agents and platform checks are reached by a platform ID, sessions by a
 * Guid key, and dump storage by a dump description.
 */
using System;

namespace ForeignMigratorCore
{
    public interface IScoutBase
    {
        Version CoreVersion
        {
            get;
        }
        bool CheckConnection();
        void InitializeScout(MigrationParameters scoutConfig);
        IAgent SelectAgent(string platformID);

        bool PlatformDetected(string platformID);
        bool PlatfromDeprecated(string platformID);
        string GetHostInfo();
        ForeignMigratorCore.Logger.LogData[] ExtractLogText(LogCategory category);
        /// <summary>
        /// Takes the same kind of Guid key that EndSession and IMigratorPlatform.GetAgent take.
        /// </summary>
        void OpenSession(Guid sessionKey);
        void EndSession(Guid sessionKey);

        void RemoveDumpStorage(DumpDescription dumpDesc);
    }
}
