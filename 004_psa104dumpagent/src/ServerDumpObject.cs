/*
 * Extends the server dump with admin permissions, UI mode, technical domain, commercial-apps flag,
 * update settings and the subdomain zone flag. Most values come from the serverParams map, and
 * automatic updates come from m_smbSettings. doServerDump adds admin permissions after the base
 * dump. The other additions hook the inherited interface, server-preference and DNS dump steps and
 * modify what the base returned.
 */
using System;
using System.Collections.Generic;
using psa9dumpagent;
using psa100dumpagent;
using psa103dumpagent;
using psa102dumpagent;
using psadumpschema;
using psadumpagent;

namespace psa104dumpagent
{
	public class ServerDumpObject : psa103dumpagent.ServerDumpObject
	{
		/// <summary>
		/// Key names looked up in serverParams, except automaticUpdates, which is read from
		/// m_smbSettings.
		/// </summary>
		private const string MISC_CLASSIC_PANEL = "classic_panel";
		private const string MISC_SIMPLE_PANEL = "simple_panel";
		private const string MISC_SIMPLE_PANEL_LOCK = "simple_panel_lock";
		private const string MISC_SHOW_COMMERCIAL_APPS = "show_commercial_apps";
		private const string MISC_PREVIEW_ZONE_DOMAIN_ID = "preview_zone_domain_id";
		private const string MISC_PREVIEW_ZONE_EXTERNAL_DOMAIN_NAME = "preview_zone_external_domain_name";
		private const string MISC_AUTOMATIC_UPDATES = "automaticUpdates";
		private const string MISC_AUTOUPGRADE_TO_STABLE = "autoupgrade_to_stable";
		private const string MISC_AUTOUPGRADE_BRANCH = "autoupgrade_branch";
		private const string MISC_SUBDOMAIN_OWN_ZONES = "subdomain_own_zones";

		public ServerDumpObject(Psa9DumpAgent dumpAgent, Admin owner, Server server) : base(dumpAgent, owner, server) { }

		protected override void doServerDump()
		{
			base.doServerDump();
			dumpAdminPermissions();
		}

		private void dumpAdminPermissions()
		{
			string permIdsList;
			// Only the first admin row is read; with no admin row, nothing is added.
			using (PSASQLRecordSet rs = Db.query("SELECT perm_id from clients where type = 'admin'"))
			{
				if (!rs.next())
				{
					return;
				}
				permIdsList = rs["perm_id"];
			}

			List<Permission> resultPermissions = new List<Permission>();
			if (!string.IsNullOrEmpty(permIdsList))
			{
				resultPermissions.AddRange(getPermissions(permIdsList));
			}

			// limitsAndPermissions is replaced only when at least one permission was found;
			// otherwise the base value stays.
			if (resultPermissions.Count > 0)
			{
				Admin.limitsAndPermissions = new AdminLimitsAndPermissions();
				Admin.limitsAndPermissions.permission = resultPermissions;
			}
		}

		protected override void dumpInterfacePreferences()
		{
			base.dumpInterfacePreferences();
			psadumpschema.Types.UiModeEntity uiMode = null;
			// Power-user mode yields Simple when locked, else Simplified when simple_panel is set,
			// else null. Otherwise the mode is Classic or Standard. Matches are exact against
			// "true", so "True" does not count.
			if (isPowerUserMode())
			{
				if (this.serverParams.ContainsKey(MISC_SIMPLE_PANEL_LOCK) && this.serverParams[MISC_SIMPLE_PANEL_LOCK] == bool.TrueString.ToLower())
				{
					uiMode = new psadumpschema.Types.UiModeEntity(psadumpschema.Types.UiModeType.Simple);
				}
				else if (this.serverParams.ContainsKey(MISC_SIMPLE_PANEL) && this.serverParams[MISC_SIMPLE_PANEL] == bool.TrueString.ToLower())
				{
					uiMode = new psadumpschema.Types.UiModeEntity(psadumpschema.Types.UiModeType.Simplified);
				}
			}
			else
			{
				if (this.serverParams.ContainsKey(MISC_CLASSIC_PANEL) && this.serverParams[MISC_CLASSIC_PANEL] == bool.TrueString.ToLower())
				{
					uiMode = new psadumpschema.Types.UiModeEntity(psadumpschema.Types.UiModeType.Classic);
				}
				else
				{
					uiMode = new psadumpschema.Types.UiModeEntity(psadumpschema.Types.UiModeType.Standard);
				}
			}

			// Always overwrites the base value, with null in power-user mode when neither simple
			// flag is "true".
			Server.interfacePreferences.uiMode = uiMode;
		}

		protected override ServerPreferences dumpServerPreferences()
		{
			// Each helper adds one field to the preferences the base built, then the same object
			// is returned.
			ServerPreferences serverPrefs = base.dumpServerPreferences();
			dumpTechnicalDomain(serverPrefs);
			dumpShowCommercialApps(serverPrefs);
			dumpUpdateSettings(serverPrefs);
			return serverPrefs;
		}

		void dumpUpdateSettings(ServerPreferences serverPrefs)
		{
			try
			{
				// Case-insensitive "true" checks; a missing branch key defaults to "release".
				bool automaticUpdates = this.m_smbSettings.ContainsKey(MISC_AUTOMATIC_UPDATES) 
					&& string.Equals(this.m_smbSettings[MISC_AUTOMATIC_UPDATES], bool.TrueString, StringComparison.OrdinalIgnoreCase);
				bool upgradeToStable = this.serverParams.ContainsKey(MISC_AUTOUPGRADE_TO_STABLE) 
					&& string.Equals(this.serverParams[MISC_AUTOUPGRADE_TO_STABLE], bool.TrueString, StringComparison.OrdinalIgnoreCase);
				string updateBranch = this.serverParams.ContainsKey(MISC_AUTOUPGRADE_BRANCH) ? this.serverParams[MISC_AUTOUPGRADE_BRANCH] : "release";

				serverPrefs.updateSettings = new UpdateSettings(automaticUpdates, upgradeToStable, updateBranch);
			}
			catch (Exception e)
			{
				// Any exception leaves updateSettings unset instead of failing the server dump.
				DumpEnv.ignoreException(e);
			}
		}

		private void dumpTechnicalDomain(ServerPreferences serverPrefs)
		{
			if (!this.serverParams.ContainsKey(MISC_PREVIEW_ZONE_DOMAIN_ID) && !this.serverParams.ContainsKey(MISC_PREVIEW_ZONE_EXTERNAL_DOMAIN_NAME))
			{
				return;
			}
			string td = null;
			if (this.serverParams.ContainsKey(MISC_PREVIEW_ZONE_DOMAIN_ID))
			{
				td = PsaStructure.GetDomainFromId(this.serverParams[MISC_PREVIEW_ZONE_DOMAIN_ID]);
			}
			// When both keys exist, the external domain name overrides the name looked up by
			// domain id.
			if (this.serverParams.ContainsKey(MISC_PREVIEW_ZONE_EXTERNAL_DOMAIN_NAME))
			{
				td = this.serverParams[MISC_PREVIEW_ZONE_EXTERNAL_DOMAIN_NAME];
			}
			// An empty or null result leaves technicalDomain unset.
			if (!string.IsNullOrEmpty(td))
			{
				serverPrefs.technicalDomain = td;
			}
		}

		private void dumpShowCommercialApps(ServerPreferences serverPrefs)
		{
			if (!this.serverParams.ContainsKey(MISC_SHOW_COMMERCIAL_APPS))
			{
				return;
			}
			try
			{
				// If building the flag from the stored string throws, the error is ignored and
				// showCommercialApps stays unset.
				serverPrefs.showCommercialApps = new psadumpschema.Types.CBoolean(this.serverParams[MISC_SHOW_COMMERCIAL_APPS]);
			}
			catch (Exception e)
			{
				DumpEnv.ignoreException(e);
			}
		}

		protected override DnsSettings dumpDnsSettings()
		{
			DnsSettings ds = base.dumpDnsSettings();
			bool subdomainOwnZones = false;
			if (this.serverParams.ContainsKey(MISC_SUBDOMAIN_OWN_ZONES))
			{
				// A missing or unparsable value leaves false, so subdomainOwnZones is always
				// written.
				bool.TryParse(this.serverParams[MISC_SUBDOMAIN_OWN_ZONES], out subdomainOwnZones);
			}
			ds.subdomainOwnZones = new psadumpschema.Types.CBoolean(subdomainOwnZones);
			return ds;
		}
	}
}
