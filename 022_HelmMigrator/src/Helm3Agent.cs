/*
 * Builds the Helm 3 side of a migration from the panel's users, domains and services. Initialize
 * sets the status to Ready, and the optional reseller and client lists narrow what GetQuickInfoXml
 * emits. GetIPAddressesXml and PrepareDump take back a quick info XML as the selection, read from
 * it only the reseller, client and domain names, and look them up again in the panel. PrepareDump
 * moves the status through Prepairing to DumpReady and writes one XML file whose name
 * InitializeDump has already put into the dump description.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Xml;
using ForeignMigratorCore;
using Helm3;

namespace HelmMigrator
{
    /// <summary>
    /// The Helm 3 platform's agent: reads the panel's resellers, clients and domains through Helm 3's
    /// API, reports them as quick info XML with their IP addresses, and writes the dump of the
    /// selected accounts.
    /// </summary>
    public class Helm3Agent : IAgent
    {
        public static class Const
        {
            public static readonly Version AgentVersion = new Version(1, 0);
            /// <summary>
            /// InitializeDump copies this into the description together with the agent version and
            /// the dump file name.
            /// </summary>
            public const string DumpFormatID = "{5B0F3C8E-2D4A-4E7B-9C61-7A1D2E3F4B50}";
            public const string DumpFileName = "helm3dump.xml";
        }

        /// <summary>
        /// Holds the AgentStatus default until Initialize or PrepareDump assigns a value.
        /// </summary>
        private AgentStatus m_status;
        // Logins given with InitializeResellersList / InitializeClientsList; null where none was given.
        private HashSet<string> m_resellers;
        private HashSet<string> m_clients;

        public string PlatformID => "{E2F787BC-6863-4496-9A59-9E4D68A7FEA3}";

        public Version AgentVersion => Const.AgentVersion;

        public AgentStatus Status => m_status;

        public bool Initialize(MigrationParameters param)
        {
            ForeignMigratorCore.Logger.Logger.Debug("Helm3Agent::Initialize");
            m_status = AgentStatus.Ready;
            return true;
        }

        public DumpDescription InitializeDump(DumpDescription dumpDesc)
        {
            dumpDesc.m_FormatID = Const.DumpFormatID;
            dumpDesc.m_FormatVersion = Const.AgentVersion;
            dumpDesc.m_LocalNativeDumpFileName = Const.DumpFileName;
            return dumpDesc;
        }

        /// <summary>Limits the quick info to these resellers (logins separated by commas), each with all its clients.</summary>
        public void InitializeResellersList(string resellers)
        {
            m_resellers = splitList(resellers);
        }

        /// <summary>Limits the quick info to these clients (logins separated by commas).</summary>
        public void InitializeClientsList(string clients)
        {
            m_clients = splitList(clients);
        }

        private static HashSet<string> splitList(string list)
        {
            // Entries are trimmed, blank entries are dropped and matching ignores case, so "
            // alice, ,Bob " gives {alice, Bob}, and "BOB" then matches.
            HashSet<string> logins = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
            foreach (string login in list.Split(','))
                if (login.Trim().Length > 0)
                    logins.Add(login.Trim());
            return logins;
        }

        /// <summary>
        /// Without lists every account is listed: resellers with their clients and domains, clients
        /// of the administrator under the root. With lists, the listed resellers (with all their
        /// clients) and the listed clients are; a listed client of a reseller not listed stands
        /// under the root.
        /// </summary>
        public string GetQuickInfoXml()
        {
            // Only when neither list was given; InitializeResellersList("") still yields an empty
            // set, so no reseller passes the filter.
            bool all = m_resellers == null && m_clients == null;
            List<CUser> users = CUser.Search();
            // Ids of the resellers that were emitted, so that the root pass below does not list
            // their clients a second time.
            HashSet<int> listedResellers = new HashSet<int>();

            XmlDocument doc = new XmlDocument();
            XmlElement root = doc.CreateElement("migration-objects-list");
            doc.AppendChild(root);

            foreach (CUser reseller in users)
            {
                // The client list never selects a reseller; with lists, a reseller passes only by
                // its own login.
                if (!reseller.IsReseller || !(all || m_resellers != null && m_resellers.Contains(reseller.LoginName)))
                    continue;
                listedResellers.Add(reseller.Id);
                XmlElement node = appendAccount(root, "reseller", reseller);
                XmlElement clients = doc.CreateElement("clients");
                // Every client of an emitted reseller is nested under it, whether or not that
                // client is in the client list.
                foreach (CUser client in users)
                    if (!client.IsReseller && client.ParentId == reseller.Id)
                        appendAccount(clients, "client", client);
                // A reseller without clients carries no empty <clients> wrapper.
                if (clients.HasChildNodes)
                    node.AppendChild(clients);
            }

            // A client goes under the root only when its parent was not emitted, so a listed
            // client of a listed reseller appears once, nested under that reseller.
            foreach (CUser client in users)
                if (!client.IsReseller && !listedResellers.Contains(client.ParentId)
                    && (all || m_clients != null && m_clients.Contains(client.LoginName)))
                    appendAccount(root, "client", client);

            return doc.OuterXml;
        }

        /// <summary>
        /// The node is attached to the parent before it is filled and then returned, so the caller
        /// can add &lt;clients&gt; after the &lt;domains&gt; element.
        /// </summary>
        private static XmlElement appendAccount(XmlElement parent, string kind, CUser user)
        {
            XmlDocument doc = parent.OwnerDocument;
            XmlElement node = doc.CreateElement(kind);
            parent.AppendChild(node);
            node.AppendChild(doc.CreateElement("name")).InnerText = user.LoginName;
            XmlElement domains = doc.CreateElement("domains");
            foreach (CDomain domain in CDomain.SearchByUser(user.Id))
                domains.AppendChild(doc.CreateElement("domain")).AppendChild(doc.CreateElement("name")).InnerText = domain.Name;
            if (domains.HasChildNodes)
                node.AppendChild(domains);
            return node;
        }

        /// <summary>Names of the resellers, clients and domains in a quick info XML.</summary>
        private static HashSet<string> selectedNames(string selectedAccounts, string kind)
        {
            // Fails on input that is not XML, which makes the selection passed to
            // GetIPAddressesXml and PrepareDump a required well-formed document.
            XmlDocument doc = new XmlDocument();
            doc.LoadXml(selectedAccounts);
            HashSet<string> names = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
            // Takes only the name children of the given kind at any depth: in
            // <reseller><name>r1</name><domains><domain><name>d.com</name>…, "reseller" gives r1
            // and "domain" gives d.com.
            foreach (XmlNode name in doc.SelectNodes("//" + kind + "/name"))
                names.Add(name.InnerText);
            return names;
        }

        /// <summary>
        /// GetIPAddressesXml and PrepareDump both go over these service types, so the dump covers
        /// the same services whose addresses were reported.
        /// </summary>
        private static readonly ServiceType[] DumpedServices = { ServiceType.WWW, ServiceType.Mail };

        /// <summary>The server IP addresses of the web and mail services of the selected domains.</summary>
        public string GetIPAddressesXml(string selectedAccounts)
        {
            HashSet<string> domains = selectedNames(selectedAccounts, "domain");
            // A list with a Contains check keeps the first-seen order and exact-string uniqueness.
            List<string> ips = new List<string>();
            // A domain is matched by name alone, so it counts even when its owner is not among the
            // selected accounts.
            foreach (CUser user in CUser.Search())
                foreach (CDomain domain in CDomain.SearchByUser(user.Id))
                    if (domains.Contains(domain.Name))
                        foreach (ServiceType type in DumpedServices)
                            foreach (CService service in CService.SearchByDomain(domain.Id, type))
                                if (!ips.Contains(service.ServerIpAddress))
                                    ips.Add(service.ServerIpAddress);

            XmlDocument doc = new XmlDocument();
            XmlElement root = doc.CreateElement("ip-addresses");
            doc.AppendChild(root);
            foreach (string ip in ips)
                ((XmlElement)root.AppendChild(doc.CreateElement("ip-address"))).SetAttribute("ip", ip);
            return doc.OuterXml;
        }

        /// <summary>
        /// Writes helm3dump.xml into m_RemoteNativeDumpDirectory: the selected resellers and clients
        /// (a client with its reseller's login) and the selected domains with their owner and their
        /// web and mail services.
        /// </summary>
        public DumpDescription PrepareDump(DumpDescription dumpDesc, string selectedAccounts)
        {
            ForeignMigratorCore.Logger.Logger.Debug($"Helm3Agent::PrepareDump selectedAccounts = {selectedAccounts}");
            // If any step below throws, the status stays at Prepairing.
            m_status = AgentStatus.Prepairing;
            HashSet<string> resellers = selectedNames(selectedAccounts, "reseller");
            HashSet<string> clients = selectedNames(selectedAccounts, "client");
            HashSet<string> domains = selectedNames(selectedAccounts, "domain");
            List<CUser> users = CUser.Search();

            XmlDocument doc = new XmlDocument();
            XmlElement root = doc.CreateElement("helm3-dump");
            doc.AppendChild(root);
            foreach (CUser user in users)
            {
                // Resellers are checked against the reseller names and clients against the client
                // names, so a login selected under the other kind does not match.
                if ((user.IsReseller ? resellers : clients).Contains(user.LoginName))
                {
                    XmlElement account = (XmlElement)root.AppendChild(doc.CreateElement(user.IsReseller ? "reseller" : "client"));
                    account.SetAttribute("name", user.LoginName);
                    // Only a reseller counts as the parent, so a client whose parent is not a
                    // reseller gets no reseller attribute.
                    CUser reseller = users.Find(u => u.Id == user.ParentId && u.IsReseller);
                    if (!user.IsReseller && reseller != null)
                        account.SetAttribute("reseller", reseller.LoginName);
                }

                // This runs for every user, selected or not, so a selected domain is written with
                // its owner's login even when the owner account is left out.
                foreach (CDomain domain in CDomain.SearchByUser(user.Id))
                {
                    if (!domains.Contains(domain.Name))
                        continue;
                    XmlElement node = (XmlElement)root.AppendChild(doc.CreateElement("domain"));
                    node.SetAttribute("name", domain.Name);
                    node.SetAttribute("owner", user.LoginName);
                    foreach (ServiceType type in DumpedServices)
                    {
                        foreach (CService service in CService.SearchByDomain(domain.Id, type))
                        {
                            XmlElement s = (XmlElement)node.AppendChild(doc.CreateElement("service"));
                            // The enum name is written, so the values follow the ServiceType
                            // member names.
                            s.SetAttribute("type", type.ToString());
                            s.SetAttribute("interface", service.InterfaceName);
                            s.SetAttribute("root-web-directory", service.RootWebDirectory);
                            s.SetAttribute("ip", service.ServerIpAddress);
                        }
                    }
                }
            }

            string file = Path.Combine(dumpDesc.m_RemoteNativeDumpDirectory, Const.DumpFileName);
            // Creates the dump directory when it is missing; Save then replaces any earlier file
            // with the same name.
            Directory.CreateDirectory(Path.GetDirectoryName(file));
            doc.Save(file);
            // The list holds the file name relative to the remote directory, not the combined
            // path.
            dumpDesc.RemoteFileList = new List<string> { Const.DumpFileName };
            m_status = AgentStatus.DumpReady;
            return dumpDesc;
        }
    }
}
