/*
 * Dump agent for the 10.2 format. It reports version "10.2" and overrides the factory methods, so
 * the inherited dump flow builds the 10.2 server, domain and site dump objects.
 */
using psadumpschema;
using psa9dumpagent;
using psa101dumpagent;
using psa100dumpagent;
using psadumpagent;

namespace psa102dumpagent
{
    public class Psa102DumpAgent : Psa101DumpAgent
    {
        public Psa102DumpAgent(DumpEnv dumpEnv, FileNameStructureCreator fsCreator)
            : base(dumpEnv, fsCreator)
        {

        }

        public override string getDumpVersion()
        {
            return "10.2";
        }

        protected override psa9dumpagent.ServerDumpObject getServerDumpObject(Admin admin, Server server)
        {
            return new ServerDumpObject(this, admin, server);
        }

        protected override psa9dumpagent.PSADomainObject getPSADomainObject(object owner, Domain domain)
        {
            return new PSADomainObject(this, owner, domain);
        }

        /// <summary>
        /// Unlike the other factories, this one passes the caller's agent to the site object
        /// instead of this instance.
        /// </summary>
        public override psa100dumpagent.SiteDumpObject CreateSiteDumpObject(Psa9DumpAgent dumpAgent, object owner, Site site, Domain webspace, psa100dumpagent.SiteAppDumpObject webspaceSiteApps)
        {
            return new SiteDumpObject(dumpAgent, owner, site, webspace, webspaceSiteApps);
        }
    }
}
