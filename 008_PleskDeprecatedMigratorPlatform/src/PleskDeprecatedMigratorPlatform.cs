/*
 * Describes a migration source for older Plesk for Windows panels whose migration is no longer
 * supported. It returns fixed identity strings and reports itself detected when the installed
 * panel version is in a fixed list. It also exposes that panel version. It supplies no agent.
 */
using System;
using System.Collections.Generic;
using ForeignMigratorCore;
using CyteVoMigratorCore;

namespace PleskDeprecatedMigratorPlatform
{
    public sealed class PleskDeprecatedMigratorPlatform : IDeprecatedPleskMigratorPlatform
    {
        public string PlatformID
        {
            get { return "{E94C5B04-4981-466d-8F6C-5A376CC3B2E4}"; }
        }

        public string PlatformName
        {
            get { return "Deprecated Plesk"; }
        }

        public string PlatformDescription
        {
            get { return "Migration from this version of Plesk for Windows was deprectated"; }
        }

        public bool PlatformDetected
        {
            get
            {
                // The list holds seven major.minor releases (7.5, 7.6 and 8.0 to 8.4), so a
                // non-small-business panel at 8.5 or any other unlisted version is not detected
                // here.
                var migrationPlatformVersions = new List<Version> { new Version(7, 5), new Version(7, 6), new Version(8, 0),
                        new Version(8, 1), new Version(8, 2), new Version(8, 3), new Version(8, 4) };
                // Only major.minor is compared: ToString(2) drops build and revision, so 8.4.1234
                // matches 8.4. The small-business edition counts as detected whatever its version;
                // no version found means no panel, as in the 8.6 platform.
                Version version = PsaUtils.getPSAVersion();
                return version != null && (migrationPlatformVersions.Contains(new Version(version.ToString(2))) || psacommon.PSAUtils.IsSmb);
            }
        }

        /// <summary>
        /// Both agent members throw NotSupportedException, so this platform cannot run a migration
        /// agent.
        /// </summary>
        public Version AgentVersion
        {
            get { throw new NotSupportedException(); }
        }

        public IAgent GetAgent(Guid sessionKey)
        {
            throw new NotSupportedException();
        }

        #region IPleskMigrationPlatform Members

        /// <summary>
        /// Queries the panel on every read rather than caching the result, so it returns null when
        /// no panel is found.
        /// </summary>
        public Version PleskVersion
        {
            get { return PsaUtils.getPSAVersion(); }
        }

        #endregion
    }
}
