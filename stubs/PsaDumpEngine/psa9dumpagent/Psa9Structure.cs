// Stand-in for the panel's dump engine (psa9dumpagent): the domains of the panel, read once, with
// their hosting and its IP addresses.
using System;
using System.Collections.Generic;
using psadumpagent;

namespace psa9dumpagent
{
    public class Psa9Structure : PsaStructure
    {
        public class DomainData
        {
            public string id;
            public string name;
            public string displayName;
            public string ownerId;
            /// <summary>Null or "0" for a domain with its own webspace.</summary>
            public string webspaceId;
            public bool hasHosting;
            public List<string> ips = new List<string>();
        }

        private readonly List<DomainData> m_domains = new List<DomainData>();

        public Psa9Structure(DumpEnv env)
            : base(env)
        {
        }

        /// <summary>
        /// Reads the accounts, the domains, then which domains host or forward and on which IPs.
        /// </summary>
        public override void Init()
        {
            base.Init();
            m_domains.Clear();
            using (PSASQLRecordSet rs = Env.db.query(getDomainsQuery()))
            {
                while (rs.next())
                {
                    m_domains.Add(readDomainData(rs));
                }
            }
            fillPhysicalHostingInfo();
            fillForwardingInfo();
        }

        protected virtual string getDomainsQuery()
        {
            return "SELECT id, name, displayName, cl_id FROM domains";
        }

        protected virtual DomainData readDomainData(PSASQLRecordSet rs)
        {
            DomainData data = new DomainData();
            data.id = rs["id"];
            data.name = rs["name"];
            data.displayName = rs["displayName"];
            data.ownerId = rs["cl_id"];
            return data;
        }

        protected virtual void fillPhysicalHostingInfo()
        {
            fillHostingIps("SELECT d.displayName, ip.ip_address FROM domains d, hosting h, IP_Addresses ip "
                + "WHERE h.dom_id = d.id AND h.ip_address_id = ip.id");
        }

        protected virtual void fillForwardingInfo()
        {
            fillHostingIps("SELECT d.displayName, ip.ip_address FROM domains d, forwarding f, IP_Addresses ip "
                + "WHERE f.dom_id = d.id AND f.ip_address_id = ip.id");
        }

        private void fillHostingIps(string query)
        {
            using (PSASQLRecordSet rs = Env.db.query(query))
            {
                while (rs.next())
                {
                    DomainData data = getDomainData(rs[0]);
                    data.hasHosting = true;
                    if (!data.ips.Contains(rs[1]))
                    {
                        data.ips.Add(rs[1]);
                    }
                }
            }
        }

        /// <summary>
        /// Throws for a name no domain has.
        /// </summary>
        protected DomainData getDomainData(string domainName)
        {
            DomainData data = findDomain(domainName);
            if (data == null)
            {
                throw new ApplicationException(string.Format("Domain {0} is not found", domainName));
            }
            return data;
        }

        private DomainData findDomain(string domainName)
        {
            return m_domains.Find(d => d.displayName == domainName);
        }

        private static bool isListed(DomainData data)
        {
            return string.IsNullOrEmpty(data.webspaceId) || data.webspaceId == "0";
        }

        public override string[] GetAllDomains()
        {
            return m_domains.FindAll(isListed).ConvertAll(d => d.displayName).ToArray();
        }

        public override string[] GetDomains(string login)
        {
            return m_domains.FindAll(d => isListed(d) && GetAccountNameFromId(d.ownerId) == login).ConvertAll(d => d.displayName).ToArray();
        }

        public override string[] GetAdminDomains()
        {
            string adminId = GetAdminId();
            return m_domains.FindAll(d => isListed(d) && d.ownerId == adminId).ConvertAll(d => d.displayName).ToArray();
        }

        public override string GetDomainId(string domainName)
        {
            DomainData data = findDomain(domainName);
            return data == null ? null : data.id;
        }

        public override string GetDomainFromId(string id)
        {
            DomainData data = m_domains.Find(d => d.id == id);
            return data == null ? null : data.displayName;
        }

        public override string GetDomainOwnerId(string domainName)
        {
            return getDomainData(domainName).ownerId;
        }

        public override string[] GetDomainIps(string domainName)
        {
            return getDomainData(domainName).ips.ToArray();
        }

        public override IList<string> GetSubscriptionInternalVhosts(string domainName, bool ascName)
        {
            string id = getDomainData(domainName).id;
            return m_domains.FindAll(d => d.webspaceId == id).ConvertAll(d => ascName ? d.name : d.displayName);
        }
    }
}
