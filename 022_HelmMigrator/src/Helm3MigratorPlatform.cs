/*
 * Presents Helm 3 as a migration source. It reports fixed identity strings and the agent version,
 * and detects a usable Helm 3 install by checking the COM ProgID, creating the security object and
 * comparing its version with 3.2. A new Helm3Agent is handed out only when detection succeeds, and
 * detection runs afresh on every read of PlatformDetected, including inside GetAgent.
 */
namespace HelmMigrator
{
    /// <summary>
    /// Implements ForeignMigratorCore.IMigratorPlatform
    /// </summary>
    public class Helm3MigratorPlatform : ForeignMigratorCore.IMigratorPlatform
    {
        /// <summary>
        /// Supported HELM version
        /// </summary>
        internal static readonly System.Version MinHelmVersion = new System.Version(3, 2);

        /// <summary>
        /// must be public and parameterless!
        /// </summary>
        public Helm3MigratorPlatform()
        {
        }

        /// <summary>
        /// <see cref="ForeignMigratorCore.IMigratorPlatform.AgentVersion" />
        /// </summary>
        public System.Version AgentVersion => Helm3Agent.Const.AgentVersion;

        /// <summary>
        /// <see cref="ForeignMigratorCore.IMigratorPlatform.PlatformName" />
        /// </summary>
        public string PlatformName => "Helm 3";

        /// <summary>
        /// <see cref="ForeignMigratorCore.IMigratorPlatform.PlatformID" />
        /// </summary>
        public string PlatformID => "{E2F787BC-6863-4496-9A59-9E4D68A7FEA3}";

        /// <summary>
        /// <see cref="ForeignMigratorCore.IMigratorPlatform.PlatformDetected" />
        /// </summary>
        public bool PlatformDetected
        {
            get
            {
                // Passing false makes an unregistered ProgID return null instead of throwing, so a
                // machine without Helm is rejected before any COM object is created.
                if (System.Type.GetTypeFromProgID("HELM.CSecurity", false) == null)
                {
                    return false;
                }

                // Creating the COM object, reading its version or parsing it can throw, and any
                // such failure is logged and counted as not detected.
                try
                {
                    var security = new Helm3.CSecurity();
                    ForeignMigratorCore.Logger.Logger.Info($"Helm 3 version detected: {security.Version}");

                    // For example, "3.1.5" compares below 3.2 and is rejected, while "3.2" and
                    // "3.2.0" pass; a non-numeric string throws and lands in the catch.
                    System.Version helmVersion = new System.Version(security.Version);
                    if (helmVersion < MinHelmVersion)
                    {
                        ForeignMigratorCore.Logger.Logger.Warning($"Helm 3 version {helmVersion} is not supported.");
                        return false;
                    }

                    return true;
                }
                catch (System.Exception ex)
                {
                    ForeignMigratorCore.Logger.Logger.Warning($"Failed to get Helm 3 version. {ex}");
                    return false;
                }
            }
        }

        /// <summary>
        /// <see cref="ForeignMigratorCore.IMigratorPlatform.GetAgent" />
        /// </summary>
        /// <param name="sessionKey">Session Key</param>
        public ForeignMigratorCore.IAgent GetAgent(System.Guid sessionKey)
        {
            // This repeats the full detection, including its COM creation and logging, on every
            // call.
            if (!PlatformDetected)
            {
                throw new ForeignMigratorCore.MigratorException($"Could not get Agent for Platform ({PlatformName})");
            }

            return new Helm3Agent();
        }

        /// <summary>
        /// <see cref="ForeignMigratorCore.IMigratorPlatform.PlatformDescription" />
        /// </summary>
        public string PlatformDescription => "Migration from Helm 3";
    }
}
