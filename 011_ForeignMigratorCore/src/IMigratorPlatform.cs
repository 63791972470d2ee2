/*
 * Describes a source platform a migration can run from, with its identity, whether it was detected
 * and its agent version, and hands out an agent for a session key.
 */
using System;

namespace ForeignMigratorCore
{
    public interface IMigratorPlatform
    {
        string PlatformID
        {
            get;
        }
        string PlatformName
        {
            get;
        }
        string PlatformDescription
        {
            get;
        }
        bool PlatformDetected
        {
            get;
        }
        Version AgentVersion
        {
            get;
        }

        IAgent GetAgent(Guid sessionKey);
    }
}
