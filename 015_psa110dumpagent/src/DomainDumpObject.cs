/*
 * Makes domain dumps use this namespace's SiteAppDumpObject for site applications, and reports the
 * DNS record ids that object collects while parsing applications as the records to ignore.
 */
namespace psa110dumpagent
{
	using System.Collections.Generic;

	public class DomainDumpObject : psa104dumpagent.DomainDumpObject
	{
		public DomainDumpObject(psa9dumpagent.Psa9DumpAgent dumpAgent, object owner, psadumpschema.Domain domain)
			: base(dumpAgent, owner, domain)
		{
		}

		public DomainDumpObject(psa9dumpagent.Psa9DumpAgent dumpAgent, object owner, psadumpschema.Site site,
				psadumpschema.Domain webspace)
			: base(dumpAgent, owner, site, webspace)
		{
		}

		protected override psa9dumpagent.SiteAppDumpObject createSiteAppDumpObject()
		{
			return new SiteAppDumpObject(DumpAgent, Domain);
		}

		protected override IList<string> getIgnoredDnsRecordsIds()
		{
			// The cast succeeds only when getDomainSiteApp yields the SiteAppDumpObject type built
			// by createSiteAppDumpObject above; any other type throws InvalidCastException.
			return ((SiteAppDumpObject)getDomainSiteApp()).ApplicationDnsRecordsIds;
		}
	}
}
