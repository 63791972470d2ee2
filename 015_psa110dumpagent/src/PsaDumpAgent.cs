/*
 * Dump agent that reports dump version 11.0 and creates the version-specific objects of this
 * namespace for domains, sites, the server, clients, resellers, SMB users and the dumpers. Each
 * override only constructs the matching subclass and hands it this agent or the supplied one, so
 * the inherited dump flow runs unchanged while these objects apply the password and DNS handling.
 */
namespace psa110dumpagent
{
	using System.Collections.Generic;

	using psadumpagent;
	using psadumpschema;
	using psa9dumpagent;

	public class PsaDumpAgent : psa104dumpagent.PsaDumpAgent
	{
		public PsaDumpAgent(DumpEnv dumpEnv, FileNameStructureCreator fsCreator)
				: base(dumpEnv, fsCreator)
		{
		}

		public override string getDumpVersion() 
		{
			return "11.0";
		}

		protected override PSADomainObject getPSADomainObject(object owner, Domain domain)
		{
			return new psa110dumpagent.DomainDumpObject(this, owner, domain);
		}

		/// <summary>
		/// Unlike the other factory methods, this one passes the dumpAgent argument through rather
		/// than this.
		/// </summary>
		public override psa100dumpagent.SiteDumpObject CreateSiteDumpObject(Psa9DumpAgent dumpAgent, object owner, Site site, Domain webspace, psa100dumpagent.SiteAppDumpObject webspaceSiteApps)
		{
			return new psa110dumpagent.SiteDumpObject(dumpAgent, owner, site, webspace, webspaceSiteApps);
		}

		protected override psa9dumpagent.ServerDumpObject getServerDumpObject(Admin admin, Server server)
		{
			return new psa110dumpagent.ServerDumpObject(this, admin, server);
		}

		protected override psa9dumpagent.PSAClientObject getPSAClientObject(object owner, psadumpschema.Client client,
				System.Collections.Generic.List<string> domains)
		{
			// The lists are copied to arrays because the constructors take string[]; a null list
			// throws NullReferenceException here.
			return new psa110dumpagent.PSAClientObject(this, owner, client, domains.ToArray());
		}

		protected override psa9dumpagent.PSAResellerObject getPSAResellerObject(object owner, 
				Reseller reseller, System.Collections.Generic.List<string> clients, 
				System.Collections.Generic.List<string> domains)
		{
			return new psa110dumpagent.PSAResellerObject(this,
					owner, reseller, clients.ToArray(), domains.ToArray());
		}

		protected override psa9dumpagent.Dumpers.DumpersFactory getDumpersFactory()
		{
			return new psa110dumpagent.Dumpers.DumpersFactory(this);
		}

		public override psa100dumpagent.SmbUserDumpObject createSmbUserDumpObject(
				psadumpschema.IUsersOwner usersOwner, psadumpschema.User user)
		{
			// This SMB user dumper marks the user's password as cleartext with no encoding after
			// the base dump when secure-passwords mode is on.
			return new psa110dumpagent.SmbUserDumpObject(this, usersOwner, user);
		}
	}
}
