// Stand-in for the panel's dump engine (psadumpagent): the panel's accounts and domains as the psa
// database holds them. Accounts are read here, domains by the version's structure.
using System;
using System.Collections.Generic;

namespace psadumpagent
{
    public abstract class PsaStructure
    {
        private class AccountData
        {
            public string id;
            public string login;
            public string type;
            public string parentId;
        }

        private readonly DumpEnv m_env;
        private readonly List<AccountData> m_accounts = new List<AccountData>();

        protected PsaStructure(DumpEnv env)
        {
            m_env = env;
        }

        public DumpEnv Env
        {
            get { return m_env; }
        }

        /// <summary>
        /// Reads the accounts: the admin, resellers and clients of the clients table.
        /// </summary>
        public virtual void Init()
        {
            m_accounts.Clear();
            using (PSASQLRecordSet rs = m_env.db.query("SELECT id, login, type, parent_id FROM clients"))
            {
                while (rs.next())
                {
                    AccountData account = new AccountData();
                    account.id = rs["id"];
                    account.login = rs["login"];
                    account.type = rs["type"];
                    account.parentId = rs["parent_id"];
                    m_accounts.Add(account);
                }
            }
        }

        public string[] GetAllAccounts()
        {
            return m_accounts.ConvertAll(a => a.login).ToArray();
        }

        public string[] GetResellers()
        {
            return m_accounts.FindAll(a => a.type == "reseller").ConvertAll(a => a.login).ToArray();
        }

        public string[] GetClients(string resellerLogin)
        {
            AccountData reseller = m_accounts.Find(a => a.login == resellerLogin);
            if (reseller == null)
            {
                return new string[0];
            }
            return m_accounts.FindAll(a => a.type == "client" && a.parentId == reseller.id).ConvertAll(a => a.login).ToArray();
        }

        public string[] GetAdminClients()
        {
            return GetClients(GetAccountNameFromId(GetAdminId()));
        }

        public bool IsClient(string login)
        {
            return m_accounts.Exists(a => a.login == login && a.type == "client");
        }

        public string GetAdminId()
        {
            AccountData admin = m_accounts.Find(a => a.type == "admin");
            return admin == null ? null : admin.id;
        }

        /// <summary>
        /// Null for an id no account has.
        /// </summary>
        public string GetAccountNameFromId(string id)
        {
            AccountData account = m_accounts.Find(a => a.id == id);
            return account == null ? null : account.login;
        }

        /// <summary>
        /// The addresses of the account's IP pool.
        /// </summary>
        public string[] GetAccountIps(string login)
        {
            List<string> ips = new List<string>();
            using (PSASQLRecordSet rs = m_env.db.query(string.Format(
                "SELECT ip.ip_address FROM clients c, ip_pool p, IP_Addresses ip "
                + "WHERE p.cl_id = c.id AND p.ip_address_id = ip.id AND c.login = '{0}'", m_env.db.escape(login))))
            {
                while (rs.next())
                {
                    ips.Add(rs[0]);
                }
            }
            return ips.ToArray();
        }

        /// <summary>
        /// "shared" or "exclusive" as the account's pool holds the address; null when it doesn't.
        /// </summary>
        public string GetAccountIpType(string login, string ip)
        {
            using (PSASQLRecordSet rs = m_env.db.query(string.Format(
                "SELECT p.type FROM clients c, ip_pool p, IP_Addresses ip "
                + "WHERE p.cl_id = c.id AND p.ip_address_id = ip.id AND c.login = '{0}' AND ip.ip_address = '{1}'",
                m_env.db.escape(login), m_env.db.escape(ip))))
            {
                return rs.next() ? rs[0] : null;
            }
        }

        /// <summary>Domains to choose from: all but those added to another's webspace.</summary>
        public abstract string[] GetAllDomains();
        /// <summary>The account's domains to choose from, by name.</summary>
        public abstract string[] GetDomains(string login);
        public abstract string[] GetAdminDomains();
        /// <summary>Null for a name no domain has.</summary>
        public abstract string GetDomainId(string domainName);
        public abstract string GetDomainFromId(string id);
        public abstract string GetDomainOwnerId(string domainName);
        public abstract string[] GetDomainIps(string domainName);
        /// <summary>The domains whose webspace is the named domain's, by ASCII or display name.</summary>
        public abstract IList<string> GetSubscriptionInternalVhosts(string domainName, bool ascName);
    }
}
