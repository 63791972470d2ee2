/*
 * Exposes Plesk 8.6 for Windows as a migration platform. PlatformDetected asks PsaUtils for the
 * installed Plesk version and matches it against 8.6. GetAgent hands out a TormeRiaImpl agent only
 * when that check passes.
 */
#region

using System;
using ForeignMigratorCore;
using ForeignMigratorCore.Logger;
using TormeRia;
using CyteVoMigratorCore;

#endregion

namespace Plesk86MigratorPlatform
{
    public class Plesk86MigratorPlatformimpl : IPleskMigrationPlatform
    {
        #region Implementation of IMigratorPlatform

        public Version AgentVersion
        {
            // Reads the version of the assembly that holds TormeRiaImpl, so it reports the agent
            // library's version rather than this class's.
            get { return typeof (TormeRiaImpl).Assembly.GetName().Version; }
        }

        public string PlatformName
        {
            get { return "Plesk 8.6"; }
        }

        public string PlatformID
        {
            get { return "{6350B4FD-A56E-4d26-A860-18F2B78DB5DA}"; }
        }

        public bool PlatformDetected
        {
            get
            {
                var releaseVersion = new Version(8, 6);
                Version detectedVersion = PsaUtils.getPSAVersion();
                // A null version means no Plesk version was found, so detection fails early.
                if (null == detectedVersion)
                {
                    Logger.Debug(string.Format("Plesk86MigrationPlatform::PlatformDetected: (false)"));
                    return false;
                }
                Logger.Debug(string.Format("Plesk86MigrationPlatform::PlatformDetected: ({0})",
                                           releaseVersion.Major == detectedVersion.Major &&
                                           releaseVersion.Minor == detectedVersion.Minor));
                // Only major and minor are compared, so 8.6.0 or 8.6.5 both match, while 8.4 or
                // 9.0 yield false.
                return releaseVersion.Major == detectedVersion.Major && releaseVersion.Minor == detectedVersion.Minor;
            }
        }

        public IAgent GetAgent(Guid sessionKey)
        {
            // Detection is re-run on every call, querying PsaUtils again, and failure throws
            // instead of returning null.
            if (false == PlatformDetected)
            {
                throw new MigratorException(string.Format("Could not get Agent for Platform ({0})", PlatformName));
            }
            Logger.Debug(string.Format("Plesk84MigrationPlatform::GetAgent"));
            return new TormeRiaImpl();
        }

        #endregion

        #region Implementation of IMigrationPlatform

        public string PlatformDescription
        {
            get { return "Migration from Plesk 8.6 for Windows"; }
        }

        public Version PleskVersion
        {
            // Uses the same PsaUtils source as detection, so this can be null when no version is
            // found.
            get { return PsaUtils.getPSAVersion(); }
        }

        #endregion
    }
}
