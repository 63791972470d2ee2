using System;
using System.Collections;

namespace ForeignMigratorCore
{
    /// <summary>
    /// Settings the migration manager hands to the scout and its agents; a value that was never set
    /// does not exist.
    /// </summary>
    [Serializable]
    public class MigrationParameters
    {
        private string m_selectedPlatformConfig;
        private Hashtable m_allPlatformsConfig;
        private Guid m_sessionKey = Guid.Empty;

        public bool IsSelectedPlatformConfigExists
        {
            get { return m_selectedPlatformConfig != null; }
        }

        public string SelectedPlatformConfig
        {
            get { return m_selectedPlatformConfig; }
            set { m_selectedPlatformConfig = value; }
        }

        public bool IsAllPlatformsConfigExists
        {
            get { return m_allPlatformsConfig != null; }
        }

        /// <summary>Each platform's config, by platform id.</summary>
        public Hashtable AllPlatformsConfig
        {
            get { return m_allPlatformsConfig; }
            set { m_allPlatformsConfig = value; }
        }

        public bool IsSessionKeyExists
        {
            get { return m_sessionKey != Guid.Empty; }
        }

        public Guid SessionKey
        {
            get { return m_sessionKey; }
            set { m_sessionKey = value; }
        }
    }
}
