/*
 * Specializes the domain dump object so that site applications are dumped with this package's
 * SiteAppDumpObject. Both constructors only pass their arguments to the base class.
 */
using psa9dumpagent;
using psadumpschema;

namespace psa103dumpagent
{
    public class DomainDumpObject : psa102dumpagent.PSADomainObject
    {
        public DomainDumpObject(Psa9DumpAgent dumpAgent, object owner, Domain domain)
            : base(dumpAgent, owner, domain)
        {

        }

        public DomainDumpObject(Psa9DumpAgent dumpAgent, object owner, Site site, Domain webspace)
            : base(dumpAgent, owner, site, webspace)
        {

        }

        protected override psa9dumpagent.SiteAppDumpObject createSiteAppDumpObject()
        {
            return new SiteAppDumpObject(DumpAgent, Domain);
        }


    }
}
