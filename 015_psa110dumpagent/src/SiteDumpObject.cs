/*
 * Site dumps skip the DNS records owned by installed applications, taking their ids from
 * getDomainSiteApp. That object must be this namespace's SiteAppDumpObject, or the cast throws.
 */
namespace psa110dumpagent 
{
	using System.Collections.Generic;

	using psa9dumpagent;
	using psadumpschema;

	public class SiteDumpObject : psa104dumpagent.SiteDumpObject
	{
		public SiteDumpObject(Psa9DumpAgent dumpAgent, object owner, Site site, Domain webspace,
				psa100dumpagent.SiteAppDumpObject webspaceSiteApps)
			: base(dumpAgent, owner, site, webspace, webspaceSiteApps)
		{ }

		protected override IList<string> getIgnoredDnsRecordsIds()
		{
			return ((SiteAppDumpObject)getDomainSiteApp()).ApplicationDnsRecordsIds;
		}
	}
}
