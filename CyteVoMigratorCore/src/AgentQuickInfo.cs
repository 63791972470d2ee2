using System;
using System.Collections;
using System.Collections.Generic;
using System.Text;
using System.Xml;
using psaobsolete;

namespace CyteVoMigratorCore
{
    /// <summary>
    /// What a panel version's psa database holds for the migration: its clients with their domains
    /// and the domains' system users, the IP addresses of selected accounts, ids of names. Each call
    /// opens its own connection through the version's database accessor.
    /// </summary>
    public abstract class AgentQuickInfo
    {
        /// <summary>
        /// A PSADatabase subclass with a public parameterless constructor.
        /// </summary>
        protected abstract Type getDatabaseAccessorType();

        /// <summary>
        /// Rows of (kind, domain name, login); the kind names the user's element in the quick info.
        /// </summary>
        protected abstract string getSqlSelectForSystemUsers();

        private PSADatabase openDatabase()
        {
            return (PSADatabase)Activator.CreateInstance(getDatabaseAccessorType());
        }

        private string selectFirst(string sql, string value)
        {
            using (PSADatabase db = openDatabase())
            {
                List<string[]> rows = db.query(sql, value);
                return rows.Count > 0 ? rows[0][0] : null;
            }
        }

        /// <summary>
        /// These three give null for a name that is not in the database.
        /// </summary>
        public string GetClientOfDomain(string domainName)
        {
            return selectFirst("SELECT c.login FROM clients AS c INNER JOIN domains AS d ON d.cl_id = c.id WHERE d.name = @p0", domainName);
        }

        public string ClientToId(string clientName)
        {
            return selectFirst("SELECT id FROM clients WHERE login = @p0", clientName);
        }

        public string DomainToId(string domainName)
        {
            return selectFirst("SELECT id FROM domains WHERE name = @p0", domainName);
        }

        /// <summary>
        /// &lt;migration-objects-list&gt; of clients (name, and their domains, each with its name and
        /// one element per system user), then an empty &lt;server/&gt; that marks the server's
        /// settings as selectable. A client without domains carries just its name.
        /// </summary>
        public string GetQuickInfoXml()
        {
            // Written by hand, since a StringBuilder-backed writer would declare UTF-16.
            StringBuilder sb = new StringBuilder(@"<?xml version=""1.0"" encoding=""UTF-8""?>");
            using (PSADatabase db = openDatabase())
            using (XmlWriter xml = XmlWriter.Create(sb, new XmlWriterSettings { OmitXmlDeclaration = true }))
            {
                List<string[]> users = db.query(getSqlSelectForSystemUsers());
                xml.WriteStartElement("migration-objects-list");
                foreach (string[] client in db.query("SELECT id, login FROM clients ORDER BY login"))
                {
                    xml.WriteStartElement("client");
                    xml.WriteElementString("name", client[1]);
                    List<string[]> domains = db.query("SELECT name FROM domains WHERE cl_id = @p0 ORDER BY name", client[0]);
                    if (domains.Count > 0)
                    {
                        xml.WriteStartElement("domains");
                        foreach (string[] domain in domains)
                        {
                            xml.WriteStartElement("domain");
                            xml.WriteElementString("name", domain[0]);
                            foreach (string[] user in users)
                                if (user[1] == domain[0])
                                    xml.WriteElementString(user[0], user[2]);
                            xml.WriteEndElement();
                        }
                        xml.WriteEndElement();
                    }
                    xml.WriteEndElement();
                }
                xml.WriteElementString("server", null);
                xml.WriteEndElement();
            }
            return sb.ToString();
        }

        /// <summary>
        /// &lt;ip-map&gt; of the IPs that the selected clients hold in their pool and the selected
        /// domains are hosted on, each once as &lt;ip&gt;&lt;shared|exclusive&gt;&lt;source&gt;; a
        /// domain's IP is exclusive when its owner's pool holds it as exclusive.
        /// </summary>
        public string GetIPAddressesXml(string selectedAccounts)
        {
            ArrayList clients, domains;
            ParseSelectedAccounts(selectedAccounts, out clients, out domains);
            List<string> shared = new List<string>();
            List<string> exclusive = new List<string>();
            using (PSADatabase db = openDatabase())
            {
                foreach (string client in clients)
                    foreach (string[] ip in db.query(
                        "SELECT i.ip_address, p.type FROM (clients AS c INNER JOIN ip_pool AS p ON c.id = p.cl_id) INNER JOIN IP_Addresses AS i ON p.ip_address_id = i.id WHERE c.login = @p0", client))
                        addIp(ip, shared, exclusive);
                foreach (string domain in domains)
                    foreach (string[] ip in db.query(
                        "SELECT i.ip_address, p.type FROM ((domains AS d INNER JOIN hosting AS h ON d.id = h.dom_id) INNER JOIN IP_Addresses AS i ON h.ip_address_id = i.id) LEFT JOIN ip_pool AS p ON p.cl_id = d.cl_id AND p.ip_address_id = i.id WHERE d.name = @p0", domain))
                        addIp(ip, shared, exclusive);
            }

            StringBuilder sb = new StringBuilder(@"<?xml version=""1.0"" encoding=""UTF-8""?>");
            using (XmlWriter xml = XmlWriter.Create(sb, new XmlWriterSettings { OmitXmlDeclaration = true }))
            {
                xml.WriteStartElement("ip-map");
                writeIps(xml, "shared", shared);
                writeIps(xml, "exclusive", exclusive);
                xml.WriteEndElement();
            }
            return sb.ToString();
        }

        private static void addIp(string[] ip, List<string> shared, List<string> exclusive)
        {
            List<string> list = ip[1] == "exclusive" ? exclusive : shared;
            if (!list.Contains(ip[0]))
                list.Add(ip[0]);
        }

        private static void writeIps(XmlWriter xml, string type, List<string> ips)
        {
            foreach (string ip in ips)
            {
                xml.WriteStartElement("ip");
                xml.WriteStartElement(type);
                xml.WriteElementString("source", ip);
                xml.WriteEndElement();
                xml.WriteEndElement();
            }
        }

        /// <summary>
        /// A selection is the quick info XML cut down to the chosen accounts: the names of its client
        /// and domain elements; true when it holds a server element. Empty selects nothing.
        /// </summary>
        internal bool ParseSelectedAccounts(string selectedAccounts, out ArrayList clients, out ArrayList domains)
        {
            clients = new ArrayList();
            domains = new ArrayList();
            if (string.IsNullOrEmpty(selectedAccounts))
                return false;
            XmlDocument doc = new XmlDocument();
            doc.LoadXml(selectedAccounts);
            foreach (XmlNode name in doc.SelectNodes("//client/name"))
                clients.Add(name.InnerText);
            foreach (XmlNode name in doc.SelectNodes("//domain/name"))
                domains.Add(name.InnerText);
            return doc.SelectSingleNode("//server") != null;
        }
    }
}
