/*
 * Finds which domains have physical hosting or forwarding for the 10.2 schema. It marks each
 * matching domain's cached data as hosted and stores the IPs of its website service. Both loaders
 * run one query for domain display names and share a single row handler.
 */
using psadumpagent;
using psa9dumpagent;
using psa100dumpagent;
using psa102dumpagent.Dumpers;
using psa9dumpagent.Dumpers;
using psadumpschema.Types;

namespace psa102dumpagent
{
    public class Psa102Structure : Psa100Structure
    {
        /// <summary>
        /// This is kept because IpDumper needs the dump agent, while the base class receives only
        /// its environment.
        /// </summary>
        Psa102DumpAgent m_dumpAgent;
        public Psa102Structure(Psa102DumpAgent dumpAgent)
            : base(dumpAgent.DumpEnv)
        {
            m_dumpAgent = dumpAgent;
        }

        protected override void fillPhysicalHostingInfo()
        {
            fillDataFromHostingQuery(
                  "select d.`displayName` "
                + "FROM domains d, hosting h, clients c "
                + "WHERE h.`dom_id` = d.`id` "
                + "AND d.`cl_id` = c.`id` "
                + "AND c.`login` <> ''");
        }

        protected override void fillForwardingInfo()
        {
            fillDataFromHostingQuery(
                  "select d.`displayName` "
                + "FROM domains d, forwarding f, clients c "
                + "WHERE f.`dom_id` = d.`id` "
                + "AND d.`cl_id` = c.`id` "
                + "AND c.`login` <> ''");
        }

        private void fillDataFromHostingQuery(string query)
        {
            // Column 0 is the display name used to find the cached domain data; both queries leave
            // out clients whose login is empty.
            using (PSASQLRecordSet rs = Env.db.query(query))
            {
                while (rs.next())
                {
                    Psa9Structure.DomainData domainData = getDomainData(rs[0]);
                    domainData.hasHosting = true;
                    domainData.ips = new IpDumper(m_dumpAgent).GetServiceIps(domainData.id, ServiceType.WEBSITE);
                }
            }
        }
    }
}
