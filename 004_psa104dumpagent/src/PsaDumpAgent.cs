/*
 * Dump agent for this schema level, whose factory overrides return this namespace's domain, site,
 * server and SMB user dump objects and dumpers factory. Inherited dumping code that calls these
 * overrides therefore builds the extended objects defined alongside it. getDumpVersion reports the
 * version string written for this level.
 */
using System;
using psa9dumpagent;
using psa9dumpagent.Dumpers;
using psadumpschema;
using psadumpagent;
using psa100dumpagent;
using psa103dumpagent;
using psa104dumpagent.Dumpers;

namespace psa104dumpagent
{
	public class PsaDumpAgent : Psa103DumpAgent
	{
		public PsaDumpAgent(DumpEnv dumpEnv, FileNameStructureCreator fsCreator) : base(dumpEnv, fsCreator) { }

		public override string getDumpVersion()
		{
			return "10.4";
		}

		protected override psa9dumpagent.PSADomainObject getPSADomainObject(Object owner, Domain domain)
		{
			return new DomainDumpObject(this, owner, domain);
		}

		/// <summary>
		/// Passes through the dumpAgent argument it receives rather than this instance.
		/// </summary>
		public override psa100dumpagent.SiteDumpObject CreateSiteDumpObject(Psa9DumpAgent dumpAgent, object owner, Site site, Domain webspace, psa100dumpagent.SiteAppDumpObject webspaceSiteApps)
		{
			return new SiteDumpObject(dumpAgent, owner, site, webspace, webspaceSiteApps);
		}

		protected override psa9dumpagent.ServerDumpObject getServerDumpObject(Admin admin, Server server)
		{
			return new ServerDumpObject(this, admin, server);
		}

		/// <summary>
		/// Used by DomainDumpObject.dumpRestrictedUsers, so restricted users also get their
		/// subscriptionName filled.
		/// </summary>
		public override psa100dumpagent.SmbUserDumpObject createSmbUserDumpObject(IUsersOwner usersOwner, User user)
		{
			return new SmbUserDumpObject(this, usersOwner, user);
		}

		override protected psa9dumpagent.Dumpers.DumpersFactory getDumpersFactory()
		{
			return new psa104dumpagent.Dumpers.DumpersFactory(this);
		}
	}

}
