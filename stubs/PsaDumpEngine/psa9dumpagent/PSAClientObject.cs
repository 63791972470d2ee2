// Stand-in for the panel's dump engine (psa9dumpagent): clients and resellers with their password,
// and their selected domains and clients.
using psadumpagent;
using psadumpschema;
using psadumpschema.Types;

namespace psa9dumpagent
{
    public class PSAClientObject : PSADumpObject
    {
        /// <summary>
        /// The client's row by login ({0}), with its password as passwd and passwd_type.
        /// </summary>
        protected string m_sqlSelectClientInfo = "SELECT clients.*, accounts.password passwd, accounts.`type` passwd_type "
            + "FROM clients, accounts WHERE clients.account_id = accounts.id AND `login`='{0}'";

        private readonly Client m_client;
        private readonly string[] m_domainNames;

        public PSAClientObject(Psa9DumpAgent dumpAgent, object owner, Client client, string[] domainNames)
            : base(dumpAgent, owner)
        {
            m_client = client;
            m_domainNames = domainNames;
        }

        /// <summary>
        /// The client goes to its reseller in the dump, or to the admin.
        /// </summary>
        public override void dump()
        {
            dumpClientInfo();
            if (Owner is Reseller)
            {
                ((Reseller)Owner).clients.Add(m_client);
            }
            else
            {
                ((Admin)Owner).clients.Add(m_client);
            }
            dumpDomains();
        }

        /// <summary>
        /// Throws for a login the query doesn't find. A client without a password has none in the
        /// dump.
        /// </summary>
        protected void dumpClientInfo()
        {
            using (PSASQLRecordSet rs = Db.query(string.Format(m_sqlSelectClientInfo, Db.escape(m_client.name))))
            {
                if (!rs.next())
                {
                    throw new System.ApplicationException(string.Format("Account {0} is not found", m_client.name));
                }
                m_client.id = rs["id"];
                m_client.contact = rs["pname"];
                m_client.email = rs["email"];
                if (rs["passwd_type"] != null)
                {
                    m_client.password = new Password(rs["passwd"]);
                    m_client.password.type = new PasswordTypeEntity(rs.getEnum<PasswordType>("passwd_type"));
                }
            }
            DumpAgent.FsCreator.RegistryObjectPath(m_client, m_client.name, m_client.id, Owner);
        }

        protected void dumpDomains()
        {
            foreach (string domain in m_domainNames)
            {
                DumpAgent.dumpObject("domain " + domain, DumpAgent.getPSADomainObject(m_client, new Domain(domain)));
            }
        }
    }

    public class PSAResellerObject : PSAClientObject
    {
        private readonly Reseller m_reseller;
        private readonly string[] m_clientNames;

        public PSAResellerObject(Psa9DumpAgent dumpAgent, object owner, Reseller reseller, string[] clientNames, string[] domainNames)
            : base(dumpAgent, owner, reseller, domainNames)
        {
            m_reseller = reseller;
            m_clientNames = clientNames;
        }

        public override void dump()
        {
            dumpClientInfo();
            ((Admin)Owner).resellers.Add(m_reseller);
            dumpDomains();
            foreach (string client in m_clientNames)
            {
                DumpAgent.dumpObject("client " + client,
                    DumpAgent.getPSAClientObject(m_reseller, new Client(client), DumpAgent.selectedDomainsOf(client)));
            }
        }
    }
}
