/*
 * Adds a connection check and a manager state to the XML status producer; the state is a flag set,
 * so several values can be held together.
 */
using System;
namespace ForeignMigratorCore
{
    public interface IMigratorStatusProducer : IStatusProducer
    {
        bool CheckConnection();
        MigratorManagerState GetState();
    }
    
    [Flags]
    public enum MigratorManagerState
    {
        None = 0,

        ScoutDeployed = (1 << 0),

        PlatformSelected = (1 << 2),

        AccountsSelected = (1 << 3),

        DumpStarted = (1 << 4),

        DumpCreated = (1 << 5),

        DumpDownloaded = (1 << 6),

        DumpNormalized = (1 << 7),

        DumpTransformed = (1 << 8),
        
        DumpRestored = (1 << 9),

        /// <summary>
        /// Requires all four bits: 0x20 | 0x40 | 0x80 | 0x100 = 0x1E0, so HasFlag(DumpPrepared) is
        /// false while any one of them is unset.
        /// </summary>
        DumpPrepared = DumpCreated | DumpDownloaded | DumpNormalized | DumpTransformed
    }
}
