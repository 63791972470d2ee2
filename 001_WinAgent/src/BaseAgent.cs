/*
 * Shared base for the remotely reachable Windows agent. Subclasses supply session handling,
 * logging and host inspection, while this class looks platforms up by ID through
 * MigratorPlatformsManager. It also obtains a platform's agent bound to the subclass's current
 * session key.
 */
namespace WinAgent
{
	using System;
	using System.Reflection;

	using ForeignMigratorCore;
	using ForeignMigratorCore.Logger;

	public abstract class BaseAgent : MarshalByRefObject, IWindowsScout
	{
		public abstract IAgent SelectAgent(string platformID);

		public abstract bool CheckConnection();
		public abstract string GetHostInfo();
		public abstract LogData[] ExtractLogText(LogCategory category);
		public abstract void OpenSession(Guid sessionKey);
		public abstract void EndSession(Guid sessionKey);
		public abstract void RemoveDumpStorage(DumpDescription dumpDesc);
		public abstract void InitializeInternalAgent(string platformId);

		protected abstract Guid getSessionKey();

		public virtual Version CoreVersion
		{
			get { return Assembly.GetAssembly(typeof(IScoutBase)).GetName().Version; }
		}

		/// <summary>
		/// A null config, or one without a selected platform config, leaves m_selectedPlatfomConfig
		/// unchanged.
		/// </summary>
		public virtual void InitializeScout(MigrationParameters scoutConfig)
		{
			if (scoutConfig != null)
			{
				if (scoutConfig.IsSelectedPlatformConfigExists)
					m_selectedPlatfomConfig = scoutConfig.SelectedPlatformConfig;
			}
		}

		/// <summary>
		/// Returns false when the ID matches no platform, and also when a lookup error is passed to
		/// Msc.HandleException and not rethrown.
		/// </summary>
		public bool PlatformDetected(string platformID)
		{
			do
			{
				try
				{
					IMigratorPlatform platform = getPlatform(platformID);
					if (platform != null)
						return platform.PlatformDetected;
				}
				catch (Exception ex)
				{
					Msc.HandleException(ex, true, true);
				}
				return false;
			} while (false);
		}

		public bool PlatfromDeprecated(string platformID)
		{
			// An unknown ID yields null, and a type test on null is false, so unknown platforms
			// count as not deprecated.
			return getPlatform(platformID) is IDeprecatedPleskMigratorPlatform;
		}

		/// <summary>
		/// Throws ArgumentException for a null or empty ID. An unknown ID comes back as null, which
		/// each caller checks itself.
		/// </summary>
		protected IMigratorPlatform getPlatform(string platformID)
		{
			if (string.IsNullOrEmpty(platformID))
				throw new ArgumentException("platformID");

			Logger.Info("BaseAgent.getPlatform started", platformID);
			IMigratorPlatform platform = MigratorPlatformsManager.GetPlatformByID(platformID);
			Logger.Info("BaseAgent.getPlatform finished", platformID);

			return platform;
		}

		/// <summary>
		/// The platform agent receives whatever getSessionKey returns at call time, which may still
		/// be Guid.Empty if no session was set.
		/// </summary>
		protected IAgent getPlatformAgent(string platformID)
		{
			IMigratorPlatform platform = getPlatform(platformID);
			if (platform != null)
				return platform.GetAgent(getSessionKey());

			throw new MigratorException(WALocalization.GetString("ERR_UNABLE_FIND_PLATFORM", platformID));
		}

		protected string m_selectedPlatfomConfig;
	}
}
