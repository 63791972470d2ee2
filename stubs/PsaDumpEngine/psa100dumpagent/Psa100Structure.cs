// Stand-in for the panel's dump engine (psa100dumpagent): the structure of version 10.0, where a
// domain may lie in another's webspace.
using psadumpagent;
using psa9dumpagent;

namespace psa100dumpagent
{
    public class Psa100Structure : Psa9Structure
    {
        public Psa100Structure(DumpEnv env)
            : base(env)
        {
        }

        protected override string getDomainsQuery()
        {
            return "SELECT id, name, displayName, cl_id, webspace_id FROM domains";
        }

        protected override DomainData readDomainData(PSASQLRecordSet rs)
        {
            DomainData data = base.readDomainData(rs);
            data.webspaceId = rs["webspace_id"];
            return data;
        }

        /// <summary>
        /// The document folder of a site's hosting; null for a site without hosting.
        /// </summary>
        public string GetSiteWwwRoot(string siteName)
        {
            using (PSASQLRecordSet rs = Env.db.query(string.Format(
                "SELECT h.www_root FROM hosting h, domains d WHERE h.dom_id = d.id AND d.displayName = '{0}'", Env.db.escape(siteName))))
            {
                return rs.next() ? rs[0] : null;
            }
        }

        /// <summary>
        /// The name of the domain whose webspace the site lies in; null for a domain with its own.
        /// </summary>
        public string GetSiteWebspace(string siteName)
        {
            string webspaceId = getDomainData(siteName).webspaceId;
            return string.IsNullOrEmpty(webspaceId) || webspaceId == "0" ? null : GetDomainFromId(webspaceId);
        }
    }
}
