// Stand-in for the panel's dump engine (psa9dumpagent): the server's part of the dump:
// preferences, interface, DNS template, database servers, templates and the certificates of the
// repository that no domain uses by default.
using System.Collections.Generic;
using psadumpagent;
using psadumpschema;

namespace psa9dumpagent
{
    public class ServerDumpObject : PSADumpObject
    {
        private readonly Admin m_admin;
        private readonly Server m_server;

        public ServerDumpObject(Psa9DumpAgent dumpAgent, Admin owner, Server server)
            : base(dumpAgent, owner)
        {
            m_admin = owner;
            m_server = server;
        }

        public Admin Admin
        {
            get { return m_admin; }
        }

        public Server Server
        {
            get { return m_server; }
        }

        public override void dump()
        {
            doServerDump();
        }

        protected virtual void doServerDump()
        {
            Server.preferences = dumpServerPreferences();
            dumpInterfacePreferences();
            Server.dnsSettings = dumpDnsSettings();
            Server.dbServers = new List<DbServer>(DumpAgent.DumpersFactory.DatabaseDumper.DumpDbServers().Values);
            Server.templates = DumpAgent.DumpersFactory.TemplateDumper.DumpTemplates();
            Server.certificates = dumpRepositoryCertificates();
        }

        protected virtual ServerPreferences dumpServerPreferences()
        {
            ServerPreferences preferences = new ServerPreferences();
            preferences.diskUsage = new DiskUsage();
            return preferences;
        }

        protected virtual void dumpInterfacePreferences()
        {
            Server.interfacePreferences = new InterfacePreferences();
        }

        /// <summary>
        /// The records of the DNS zone template.
        /// </summary>
        protected virtual DnsSettings dumpDnsSettings()
        {
            DnsSettings settings = new DnsSettings();
            using (PSASQLRecordSet rs = Db.query("SELECT type, host, val, opt FROM dns_recs_t"))
            {
                while (rs.next())
                {
                    DnsRecord record = new DnsRecord();
                    record.type = rs["type"];
                    record.host = rs["host"];
                    record.val = rs["val"];
                    record.opt = rs["opt"];
                    settings.records.Add(record);
                }
            }
            return settings;
        }

        /// <summary>
        /// In the panel's power user mode the server has one account to look after.
        /// </summary>
        protected bool isPowerUserMode()
        {
            return serverParams.ContainsKey("power_user_panel") && serverParams["power_user_panel"] == "true";
        }

        /// <summary>
        /// The permissions of a permission set, by the set's id.
        /// </summary>
        protected IList<Permission> getPermissions(string permIdsList)
        {
            List<Permission> permissions = new List<Permission>();
            using (PSASQLRecordSet rs = Db.query(string.Format("SELECT permission, value FROM Permissions WHERE id = {0}", Db.escape(permIdsList))))
            {
                while (rs.next())
                {
                    permissions.Add(new Permission(rs["permission"], rs["value"]));
                }
            }
            return permissions;
        }

        /// <summary>
        /// The certificates on the IP addresses of a domain's hosting.
        /// </summary>
        protected virtual List<string> getDomainDefaultCertsIds(string id)
        {
            List<string> certIds = new List<string>();
            using (PSASQLRecordSet rs = Db.query(string.Format(
                "SELECT c.id FROM hosting h, IP_Addresses ip, certificates c "
                + "WHERE h.ip_address_id = ip.id AND ip.ssl_certificate_id = c.id AND h.dom_id = {0}", Db.escape(id))))
            {
                while (rs.next())
                {
                    certIds.Add(rs["id"]);
                }
            }
            return certIds;
        }

        /// <summary>
        /// The certificates that are no domain's default; those are dumped with their domains.
        /// </summary>
        private List<string> dumpRepositoryCertificates()
        {
            List<string> domainCerts = new List<string>();
            foreach (string domain in PsaStructure.GetAllDomains())
            {
                domainCerts.AddRange(getDomainDefaultCertsIds(PsaStructure.GetDomainId(domain)));
            }
            List<string> certIds = new List<string>();
            using (PSASQLRecordSet rs = Db.query("SELECT id FROM certificates"))
            {
                while (rs.next())
                {
                    if (!domainCerts.Contains(rs["id"]))
                    {
                        certIds.Add(rs["id"]);
                    }
                }
            }
            return certIds;
        }
    }
}
