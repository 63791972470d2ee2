/*
 * Builds an inventory of a hosting panel's accounts and resource usage and runs a full migration
 * dump of a chosen set of accounts. The constructor creates a configuration-only, migration-mode
 * environment of the concrete TDumpEnv type. getQuickInfo and getIpAddressXml read that
 * environment's PsaStructure to emit XML listing resellers, clients, domains and IP addresses.
 * Dump builds a second environment from a DumpDescription, narrows it to the accounts that
 * parseSelectedAccounts extracts from the selection XML, and runs it. fillResourceUsage refills
 * two shared fields from direct panel-database queries: one CapabilityInfo for the whole server,
 * and a per-domain dictionary that several queries merge into through getDomainResourceUsage.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Xml;
using ForeignMigratorCore;
using ForeignMigratorCore.Logger;
using psadumpagent;

namespace CyteVo
{
    public abstract partial class PsaInfo<TDumpEnv> : PsaInfoBase
        where TDumpEnv : DumpEnv
    {
        /// <summary>
        /// A static constructor runs once per closed generic type, so each distinct TDumpEnv used
        /// with this class registers its own MigratorLogWriter.
        /// </summary>
        static PsaInfo()
        {
            // Direct logging to migrator log.
            ixvarel.Logger.Logger.AddLogWriter(new MigratorLogWriter("migrator"));
        }

        /// <summary>
        /// Environment created in the constructor with configuration-only parameters; getQuickInfo,
        /// getIpAddressXml and parseSelectedAccounts read the panel structure through it, while
        /// Dump builds and disposes its own environment instead.
        /// </summary>
        protected TDumpEnv m_dumpEnv;
        private DumpParams m_dumpParams;
        /// <summary>
        /// Per-domain usage keyed by domain name; each fillResourceUsage call replaces the whole
        /// dictionary, and it is protected so derived classes can read or extend it.
        /// </summary>
        protected Dictionary<string, CapabilityInfo> m_domainsResourceUsage;
        /// <summary>
        /// Server-wide usage (license counts, settings, free space, database servers, packages),
        /// replaced on every fillResourceUsage call.
        /// </summary>
        private CapabilityInfo m_serverResourceUsage;

        public PsaInfo(MigrationParameters parameters)
        {
            applyParams(parameters);
        }

        /// <summary>
        /// Every call replaces both m_dumpParams and m_dumpEnv, so the environment always reflects
        /// the defaults set here rather than anything in the parameters argument.
        /// </summary>
        private void applyParams(MigrationParameters parameters)
        {
            m_dumpParams = new DumpParams();
            m_dumpParams.MigrationMode = true;
            m_dumpParams.ConfigurationOnly = true; // configuration only is default

            m_dumpParams.m_verboseLevel = -1;
            m_dumpEnv = newDumpEnv(m_dumpParams);
        }

        /// <summary>
        /// Creates TDumpEnv through reflection because a generic type parameter cannot be
        /// constructed with arguments directly. TDumpEnv must have a public constructor taking
        /// exactly DumpParams; otherwise GetConstructor returns null and the Invoke call throws a
        /// NullReferenceException.
        /// </summary>
        private TDumpEnv newDumpEnv(DumpParams dumpParams)
        {
            var envType = typeof(TDumpEnv);
            var ctor = envType.GetConstructor(new[] { dumpParams.GetType() });
            return (TDumpEnv)ctor.Invoke(new object[] { dumpParams });
        }

        /// <summary>
        /// Writes one ip element per address assigned to the account; a null or empty address list
        /// writes nothing.
        /// </summary>
        private void writeIpPool(XmlWriter xmlWriter, string accountLogin)
        {
            string[] ips = m_dumpEnv.PsaStructure.GetAccountIps(accountLogin);
            if (ips != null && ips.Length > 0)
            {
                foreach (string ip in ips)
                    writeIp(xmlWriter, accountLogin, ip);
            }
        }

        /// <summary>
        /// Produces ip, then exclusive or shared, then source holding the address. Only the exact
        /// type string "exclusive" selects the exclusive element; any other value, including null,
        /// is written as shared.
        /// </summary>
        private void writeIp(XmlWriter xmlWriter, string accountLogin, string ip)
        {
            xmlWriter.WriteStartElement("ip");
            if (m_dumpEnv.PsaStructure.GetAccountIpType(accountLogin, ip) == "exclusive")
                xmlWriter.WriteStartElement("exclusive");
            else
                xmlWriter.WriteStartElement("shared");

            xmlWriter.WriteElementString("source", ip);
            // The two end calls close the exclusive/shared element and then the ip element, in
            // that order.
            xmlWriter.WriteEndElement();
            xmlWriter.WriteEndElement();
        }

        /// <summary>
        /// Emits a domain element with a name child for each entry; a null or empty array writes
        /// nothing, so callers can add a wrapper element without checking.
        /// </summary>
        private void writeDomains(XmlWriter xmlWriter, string ownerLogin, string[] domains, string vendorLogin)
        {
            if (domains != null && domains.Length > 0)
            {
                foreach (string domain in domains)
                {
                    xmlWriter.WriteStartElement("domain");
                    xmlWriter.WriteElementString("name", domain);


                    xmlWriter.WriteEndElement();
                }
            }
        }

        /// <summary>
        /// Writes one client element per login, nesting that client's domains. A null or empty
        /// array writes nothing.
        /// </summary>
        private void writeClients(XmlWriter xmlWriter, string[] clients, string vendorLogin)
        {
            if (clients != null && clients.Length > 0)
            {
                foreach (string client in clients)
                {
                    xmlWriter.WriteStartElement("client");

                    xmlWriter.WriteElementString("name", client);

                    // Unlike the checks on the clients array, GetDomains' result is read without a
                    // null check, so it must return an array (empty when the client owns no
                    // domains).
                    string[] domains = m_dumpEnv.PsaStructure.GetDomains(client);

                    // The domains wrapper is written only when there is at least one domain, so
                    // empty domains elements never appear.
                    if (domains.Length > 0)
                    {
                        xmlWriter.WriteStartElement("domains");
                        writeDomains(xmlWriter, client, domains, vendorLogin);
                        xmlWriter.WriteEndElement();
                    }

                    xmlWriter.WriteEndElement();
                }
            }
        }

        /// <summary>
        /// Returns an XML string with the root migration-objects-list. Each reseller gets a
        /// reseller element with a name and optional clients and domains wrappers. Admin-owned
        /// clients and domains follow directly under the root with no wrapper, then empty
        /// admin-info and server elements. For example, one reseller r1 with client c1 owning d1,
        /// plus an admin domain a1, yields reseller(name r1, clients(client(name c1, domains(domain
        /// d1)))), domain(name a1), admin-info, server.
        /// </summary>
        public override string getQuickInfo()
        {
            Logger.Debug("AgentQuickInfo::getQuickInfo start");
            // Rebuilds both resource-usage fields before the XML is written, passing the enum's
            // default value as the mode.
            fillResourceUsage(default(DumpConfigurationMode));
            // The declaration is written into the StringBuilder by hand and OmitXmlDeclaration is
            // set, so WriteStartDocument does not emit a second one; the result always starts with
            // the UTF-8 declaration text.
            StringBuilder sb = new StringBuilder(@"<?xml version=""1.0"" encoding=""UTF-8""?>");
            XmlWriterSettings settings = new XmlWriterSettings();
            settings.Indent = false;
            settings.Encoding = Encoding.UTF8;
            settings.OmitXmlDeclaration = true;

            using (XmlWriter xmlWriter = XmlWriter.Create(sb, settings))
            {
                xmlWriter.WriteStartDocument();
                xmlWriter.WriteStartElement("migration-objects-list");

                foreach (string reseller in m_dumpEnv.PsaStructure.GetResellers())
                {
                    xmlWriter.WriteStartElement("reseller");

                    xmlWriter.WriteElementString("name", reseller);

                    // Reads Length without a null check, so GetClients must return an array even
                    // when the reseller has no clients.
                    string[] clients = m_dumpEnv.PsaStructure.GetClients(reseller);

                    if (clients.Length > 0)
                    {
                        xmlWriter.WriteStartElement("clients");
                        writeClients(xmlWriter, clients, reseller);
                        xmlWriter.WriteEndElement();
                    }



                    // The reseller's own domains follow its clients inside the same reseller
                    // element, and are wrapped only when non-empty.
                    string[] domains = m_dumpEnv.PsaStructure.GetDomains(reseller);

                    if (domains.Length > 0)
                    {
                        xmlWriter.WriteStartElement("domains");
                        writeDomains(xmlWriter, reseller, domains, reseller);
                        xmlWriter.WriteEndElement();
                    }

                    xmlWriter.WriteEndElement();
                }

                // Admin clients are written straight under the root without a clients wrapper. The
                // vendor login passed along is the admin account's name, resolved from the admin
                // id.
                writeClients(
                    xmlWriter, m_dumpEnv.PsaStructure.GetAdminClients(),
                    m_dumpEnv.PsaStructure.GetAccountNameFromId(m_dumpEnv.PsaStructure.GetAdminId()));

                // Admin domains also sit directly under the root. The admin account name is looked
                // up again for each argument.
                writeDomains(
                    xmlWriter,
                    m_dumpEnv.PsaStructure.GetAccountNameFromId(m_dumpEnv.PsaStructure.GetAdminId()),
                    m_dumpEnv.PsaStructure.GetAdminDomains(),
                    m_dumpEnv.PsaStructure.GetAccountNameFromId(m_dumpEnv.PsaStructure.GetAdminId()));

                // A null value makes WriteElementString produce an empty admin-info element.
                xmlWriter.WriteElementString("admin-info", null);
                xmlWriter.WriteStartElement("server");
                xmlWriter.WriteEndElement();

                xmlWriter.WriteEndElement();
                xmlWriter.WriteEndDocument();

                // Flushes so the StringBuilder holds the complete document; sb is read only after
                // the using block has closed the writer.
                xmlWriter.Flush();
            }
            Logger.Debug("AgentQuickInfo::getQuickInfo done");

            return sb.ToString();
        }

        /// <summary>
        /// Gathers every IP used by the selected resellers, clients and domains into two
        /// de-duplicated lists and passes them, in first-seen order, to QuickInfo.writeIpMap. The
        /// two loops fall back differently. An account IP counts as shared only when its type is
        /// exactly "shared". A domain IP counts as exclusive only when its owner's type for it is
        /// exactly "exclusive".
        /// </summary>
        public override string getIpAddressXml(string selectedAccounts)
        {
            Logger.Debug(string.Format("Selected accounts: {0}", selectedAccounts));
            List<string> resellers, clients, domains;

            Dictionary<string, object> backupParams;
            // An empty or null selection expands to every reseller, client and domain; see
            // parseSelectedAccounts.
            parseSelectedAccounts(selectedAccounts, out backupParams, out resellers, out clients, out domains);

            List<string> shared = new List<string>();
            List<string> exclusive = new List<string>();
            // Resellers and clients are handled together because both are classified by the same
            // per-account IP type lookup. Duplicate IPs across accounts are removed by the
            // Contains checks below.
            List<string> accounts = new List<string>();

            if (resellers != null)
                accounts.AddRange(resellers);
            if (clients != null)
                accounts.AddRange(clients);

            // The GetAccountIps result is enumerated without a null check, so it must be an array
            // for every selected account.
            foreach (string account in accounts)
                foreach (string ip in m_dumpEnv.PsaStructure.GetAccountIps(account))
                    if (m_dumpEnv.PsaStructure.GetAccountIpType(account, ip) == "shared")
                    {
                        if (!shared.Contains(ip)) shared.Add(ip);
                    }
                    else
                    {
                        if (!exclusive.Contains(ip)) exclusive.Add(ip);
                    }

            // A domain's IPs are classified through the owning account rather than the domain. For
            // example, if domain d uses IP A and its owner's type for A is "exclusive", A goes to
            // exclusive. If reseller r already listed A as shared, A ends up in both lists.
            if (domains != null && domains.Count > 0)
            {
                foreach (string domain in domains)
                {
                    foreach (string ip in m_dumpEnv.PsaStructure.GetDomainIps(domain))
                    {
                        // Empty or null IP entries from GetDomainIps are skipped.
                        if (!string.IsNullOrEmpty(ip))
                        {
                            // The owner is resolved inside the IP loop, so the same lookup repeats
                            // for each IP of a domain.
                            string owner = m_dumpEnv.PsaStructure.GetAccountNameFromId(m_dumpEnv.PsaStructure.GetDomainOwnerId(domain));
                            if (m_dumpEnv.PsaStructure.GetAccountIpType(owner, ip) == "exclusive")
                            {
                                if (!exclusive.Contains(ip)) exclusive.Add(ip);
                            }
                            else
                            {
                                if (!shared.Contains(ip)) shared.Add(ip);
                            }
                        }
                    }
                }
            }

            return QuickInfo.writeIpMap(shared.ToArray(), exclusive.ToArray());
        }

        /// <summary>
        /// On return all four out values are assigned, and the three lists are never null. A
        /// non-empty selection string is parsed by QuickInfo.parseQuickInfo, and any null array it
        /// returns becomes an empty list. A null or empty selection means "everything": admin-info,
        /// server and license flags, all resellers, admin clients followed by each reseller's
        /// clients, and all domains.
        /// </summary>
        private void parseSelectedAccounts(string selectedAccounts,
            out Dictionary<string, object> backupParams, out List<string> resellers,
            out List<string> clients, out List<string> domains)
        {
            resellers = new List<string>();
            clients = new List<string>();
            domains = new List<string>();
            // Assigned before branching so the out parameter is set on both paths; in the parsing
            // branch parseQuickInfo overwrites it with its own dictionary.
            backupParams = new Dictionary<string, object>();

            if (!string.IsNullOrEmpty(selectedAccounts))
            {
                string[] resellersArr, clientsArr, domainsArr;
                QuickInfo.parseQuickInfo(selectedAccounts, out backupParams, out resellersArr, out clientsArr, out domainsArr);

                if (resellersArr != null)
                    resellers.AddRange(resellersArr);

                if (clientsArr != null)
                    clients.AddRange(clientsArr);

                if (domainsArr != null)
                    domains.AddRange(domainsArr);
            }
            else
            {
                // The true values are not inspected later; Dump only checks whether each key is
                // present.
                backupParams.Add("admin-info", true);
                backupParams.Add("server", true);
                backupParams.Add("license", true);
                // Collects the reseller list first because the loop below fetches each reseller's
                // clients from it and appends them after the admin clients.
                resellers.AddRange(m_dumpEnv.PsaStructure.GetResellers());
                clients.AddRange(m_dumpEnv.PsaStructure.GetAdminClients());
                domains.AddRange(m_dumpEnv.PsaStructure.GetAllDomains());
                foreach (string reseller in resellers)
                    clients.AddRange(m_dumpEnv.PsaStructure.GetClients(reseller));
            }
        }

        /// <summary>
        /// Runs a full, not configuration-only, dump of the selected accounts into
        /// dumpDesc.m_RemoteNativeDumpDirectory and returns the same dumpDesc object. Parameters
        /// are set before the environment is created, then account selection is applied, then the
        /// dump runs. The environment is disposed whether or not the dump succeeds.
        /// </summary>
        public override DumpDescription Dump(DumpDescription dumpDesc, string selectedAccounts)
        {
            if (string.IsNullOrEmpty(dumpDesc.m_RemoteNativeDumpDirectory))
            {
                // An empty string also takes this path, so both null and "" raise
                // ArgumentNullException.
                throw new ArgumentNullException("dumpDesc.m_RemoteNativeDumpDirectory");
            }
            if (!System.IO.Directory.Exists(dumpDesc.m_RemoteNativeDumpDirectory))
            {
                // Directory.CreateDirectory also creates any missing parent directories.
                System.IO.Directory.CreateDirectory(dumpDesc.m_RemoteNativeDumpDirectory);
            }
            Dictionary<string, object> backupParams;

            DumpParams dumpParams = new DumpParams();
            dumpParams.MigrationMode = true;
            dumpParams.ConfigurationOnly = false;

			// Native backup path
			dumpParams.m_sessionPath = dumpDesc.m_RemoteNativeDumpDirectory;
			dumpParams.m_repositoryUrl = dumpDesc.m_RemoteNativeDumpDirectory;

            // In deferred-content mode the agent URI, admin login, admin password and transport
            // name are copied from the description's connection parameters into the dump
            // parameters.
            if (dumpDesc.m_DeferredContentMode)
            {
                dumpParams.m_deferredContentMode = true;
                dumpParams.m_deferredContentAgentUrl = dumpDesc.m_ConnectionParameters.m_URI;
                dumpParams.m_deferredContentAgentLogin = dumpDesc.m_ConnectionParameters.m_AdminLogin;
                dumpParams.m_deferredContentAgentPassword = dumpDesc.m_ConnectionParameters.m_AdminPassword;
                dumpParams.m_deferredContentTransport = dumpDesc.m_ConnectionParameters.Transport.ToString();
            }

            // When native MSSQL backup is supported the MSSQL format switches to NativeWithPax;
            // otherwise the DumpParams default stays.
            if (dumpDesc.m_MssqlNativeBackupModeSupported)
            {
                dumpParams.m_msSqlDumpFormat = DumpMsSqlFormat.NativeWithPax;
            }

            // A custom mysqldump path is applied only when one is given; otherwise the DumpParams
            // default stays.
            if (!string.IsNullOrEmpty(dumpDesc.m_mysqlDumpBinaryPath))
            {
                dumpParams.m_mysqlDumpBinaryPath = dumpDesc.m_mysqlDumpBinaryPath;
            }
            
            List<string> resellers, clients, domains;
            parseSelectedAccounts(selectedAccounts, out backupParams, out resellers, out clients, out domains);

            // The admin-info, server and license flags are driven by key presence. An empty
            // selection string always yields all three keys, while a parsed selection sets only
            // the keys it contains and leaves the others false.
            if (backupParams != null && backupParams.Count > 0)
            {
                dumpParams.m_dumpAdminInfo = backupParams.ContainsKey("admin-info");
                dumpParams.m_dumpServerInfo = backupParams.ContainsKey("server");
                dumpParams.DumpLicense = backupParams.ContainsKey("license");
                // Only the two listed filter values change m_dumpConfigurationMode; without a
                // filter key, or with any other value, the DumpParams default remains.
                if (backupParams.ContainsKey("filter"))
                {   
                    switch ((QuickInfoBackupFilter)backupParams["filter"])
                    {
                        case QuickInfoBackupFilter.ConfigurationDump:
                            dumpParams.m_dumpConfigurationMode = DumpConfigurationMode.AllConfiguration; 
                            break;
                        case QuickInfoBackupFilter.SettingsAndStructureDump:
                            dumpParams.m_dumpConfigurationMode = DumpConfigurationMode.PlanAndSubscriptionOnly;
                            break;
                    }
                }
            }

            // A fresh environment separate from m_dumpEnv, so the full-dump parameters never touch
            // the configuration-only environment used for quick info.
            DumpEnv dumpEnv = newDumpEnv(dumpParams);
            try
            {
                // For each of resellers, clients and domains, an empty list means "exclude all of
                // that kind", not "include all". For example, a selection naming only domain d1
                // excludes every reseller and every client and selects just d1. An empty selection
                // string never gets here with empty lists, because parseSelectedAccounts fills
                // them.
                if (resellers != null && resellers.Count > 0)
                    dumpEnv.SelectResellers(resellers.ToArray());
                else
                    dumpEnv.ExcludeResellers(dumpEnv.PsaStructure.GetResellers());

                if (clients != null && clients.Count > 0)
                    dumpEnv.SelectClients(clients.ToArray());
                else
                {
                    // With no clients selected, every account for which IsClient is true is
                    // excluded; all other accounts are left as they are.
                    List<string> nonAdminclients = new List<string>();
                    foreach (string client in dumpEnv.PsaStructure.GetAllAccounts())
                    {
                        if (dumpEnv.PsaStructure.IsClient(client))
                            nonAdminclients.Add(client);
                    }
                    dumpEnv.ExcludeClients(nonAdminclients.ToArray());
                }

                if (domains != null && domains.Count > 0)
                    dumpEnv.SelectDomains(domains.ToArray());
                else
                    dumpEnv.ExcludeDomains(dumpEnv.PsaStructure.GetAllDomains());

                // These caches are static, so they persist between Dump calls in the same process
                // unless cleared here before each run.
                psa9dumpagent.VHostContentBuilder.ResetCache();
                psa9dumpagent.PSADumpObject.ResetCache();
                // Hands the registered database server information from the description to the
                // environment before dumping.
                dumpEnv.remoteDbServers = dumpDesc.m_RegisteredDbServersInfo;
                try
                {
                    // writeExecuteResult gets true on failure and false on success for the same
                    // session path. On failure, the exception text and the environment's log path
                    // are folded into the MigratorException message, and the original exception is
                    // not attached as an inner exception.
                    dumpEnv.Dump();
                }
                catch(Exception e)
                {
                    DumpEnv.writeExecuteResult(dumpParams.m_sessionPath, true);
                    throw new MigratorException(
                        string.Format("Unable to make dump: {0}\nSee details in {1} at the source host.", 
                        e.ToString(), dumpEnv.getPsaDumpLogPath()));
                }
                DumpEnv.writeExecuteResult(dumpParams.m_sessionPath, false);
            }
            finally
            {
                if (dumpEnv != null)
                {
                    dumpEnv.Dispose();
                }
            }
            
            return dumpDesc;
        }
        
        /// <summary>
        /// Server-wide collectors run first into a new CapabilityInfo, then the per-domain
        /// collectors run against a new dictionary. Each per-domain collector finds or creates the
        /// domain's entry, so results from different queries merge into one CapabilityInfo per
        /// domain name. Derived classes can change individual steps through the virtual collectors
        /// and query methods.
        /// </summary>
        protected virtual void fillResourceUsage(DumpConfigurationMode dumpMode)
        {
            m_serverResourceUsage = new CapabilityInfo();
            getLicenseResourceUsage(m_serverResourceUsage);
            getMiscSettings(m_serverResourceUsage);
            getAxfrNetworksUsageInTemplate(m_serverResourceUsage);
            getFreeDiskSpace(m_serverResourceUsage);
            addUsedPhpScriptingOnServer(m_serverResourceUsage);
            getDatabaseServersInfo(m_serverResourceUsage);
            addSoftwarePackages(m_serverResourceUsage);

            m_domainsResourceUsage = new Dictionary<string, CapabilityInfo>();
            getUsedSysUsers(m_domainsResourceUsage);
            getUsedDomainsChildrenCount(m_domainsResourceUsage);
            getUsedDiskSpace(m_domainsResourceUsage);
            getUsedDbServers(m_domainsResourceUsage);
            getUsedRemoteDatabases(m_domainsResourceUsage);
            getDbServerParams(m_domainsResourceUsage);
            getUsedScripting(m_domainsResourceUsage);
            getUsedSpamFilterResource(m_domainsResourceUsage);
            getUsedAntivirusResource(m_domainsResourceUsage);
            getUsedWebmail(m_domainsResourceUsage);
            getAxfrNetworksUsageInDnsZone(m_domainsResourceUsage);
            getUsedMail(m_domainsResourceUsage);
            getUsedDns(m_domainsResourceUsage);
            getUsedStatistic(m_domainsResourceUsage);
            getIisAppPool(m_domainsResourceUsage);
            getHardQuota(m_domainsResourceUsage);
        }

        /// <summary>
        /// DISTINCT over the mail join returns each domain with at least one mail row once, marking
        /// it with a mail component.
        /// </summary>
        private void getUsedMail(Dictionary<string, CapabilityInfo> domainsResourceUsage)
        {
            using (PsaFactory.IPSARecordset recordset = PsaFactory.Psafactory.psa.db.query(
                    "SELECT DISTINCT domains.name FROM domains INNER JOIN mail ON domains.id = mail.dom_id"))
            {
                while (recordset.next())
                {
                    string domainAscName = recordset[0];
                    getDomainResourceUsage(domainsResourceUsage, domainAscName).AddComponent("mail", "true");
                }
            }
        }

        /// <summary>
        /// Domains whose dns_zone_id is non-zero are marked with a dns component.
        /// </summary>
        private void getUsedDns(Dictionary<string, CapabilityInfo> domainsResourceUsage)
        {
            using (PsaFactory.IPSARecordset recordset = PsaFactory.Psafactory.psa.db.query(
                "SELECT name FROM domains WHERE dns_zone_id <> 0"))
            {
                while (recordset.next())
                {
                    string domainAscName = recordset[0];

                    CapabilityInfo resourceUsage = getDomainResourceUsage(domainsResourceUsage, domainAscName);
                    resourceUsage.AddComponent("dns", "true");
                }
            }
        }

        /// <summary>
        /// Marks domains whose hosting system user has a quota greater than zero with hard_quota.
        /// </summary>
        private void getHardQuota(Dictionary<string, CapabilityInfo> domainsResourceUsage)
        {
            using (PsaFactory.IPSARecordset recordset = PsaFactory.Psafactory.psa.db.query(
                "SELECT d.name FROM (domains AS d INNER JOIN hosting AS h ON d.id = h.dom_id) INNER JOIN sys_users AS s ON h.sys_user_id = s.id " +
                "WHERE s.quota > 0"))
            {
                while (recordset.next())
                {
                    string domainAscName = recordset[0];

                    CapabilityInfo resourceUsage = getDomainResourceUsage(domainsResourceUsage, domainAscName);
                    resourceUsage.AddComponent("hard_quota", "true");
                }
            }
        }

        /// <summary>
        /// Fetches every domain parameter row and filters for iis_app_pool in code, ignoring case.
        /// The parameter name is stored as spelled in the database together with its value.
        /// </summary>
        protected virtual void getIisAppPool(Dictionary<string, CapabilityInfo> domainsResourceUsage)
        {
            using (PsaFactory.IPSARecordset recordset = PsaFactory.Psafactory.psa.db.query(
                    "SELECT domains.name, dom_param.param, dom_param.val " +
                        "FROM domains INNER JOIN dom_param ON domains.id = dom_param.dom_id"))
            {
                while (recordset.next())
                {
                    if (string.Compare(recordset[1], "iis_app_pool", StringComparison.OrdinalIgnoreCase) == 0)
                    {
                        string domainAscName = recordset[0];
                        string paramName = recordset[1];
                        string paramValue = recordset[2];
                        CapabilityInfo resourceUsage = getDomainResourceUsage(domainsResourceUsage, domainAscName);
                        resourceUsage.AddMisc(paramName, paramValue);
                    }
                }
            }
        }
        /// <summary>
        /// Same pattern as getIisAppPool, but for stat_ttl: the value is added as a misc entry for
        /// the domain.
        /// </summary>
        protected virtual void getUsedStatistic(Dictionary<string, CapabilityInfo> domainsResourceUsage)
        {
            using (PsaFactory.IPSARecordset recordset = PsaFactory.Psafactory.psa.db.query(
                    "SELECT domains.name, dom_param.param, dom_param.val " +
                        "FROM domains INNER JOIN dom_param ON domains.id = dom_param.dom_id"))
            {
                while (recordset.next())
                {
                    if (string.Compare(recordset[1], "stat_ttl", StringComparison.OrdinalIgnoreCase) == 0 )
                    {
                        string domainAscName = recordset[0];
                        string paramName = recordset[1];
                        string paramValue = recordset[2];
                        CapabilityInfo resourceUsage = getDomainResourceUsage(domainsResourceUsage, domainAscName);
                        resourceUsage.AddMisc(paramName, paramValue);
                    }
                }
            }
        }

        /// <summary>
        /// The four unioned branches tag each row as sysuser, webuser, ftpuser or fpseuser, then
        /// give the domain name and the system login. Each row becomes a misc entry keyed by the
        /// tag with the login as value. UNION drops identical rows.
        /// </summary>
        private void getUsedSysUsers(Dictionary<string, CapabilityInfo> domainsResourceUsage)
        {
            using (PsaFactory.IPSARecordset recordset = PsaFactory.Psafactory.psa.db.query(
                    "SELECT 'sysuser', d.name, s.login FROM (domains AS d INNER JOIN hosting AS h ON d.id = h.dom_id) INNER JOIN sys_users AS s ON h.sys_user_id = s.id " +
		        	"UNION SELECT 'webuser', d.name, s.login FROM (domains AS d INNER JOIN web_users AS h ON d.id = h.dom_id) INNER JOIN sys_users AS s ON h.sys_user_id = s.id " +
		        	"UNION SELECT 'ftpuser', d.name, s.login FROM (domains AS d INNER JOIN ftp_users AS h ON d.id = h.dom_id) INNER JOIN sys_users AS s ON h.sys_user_id = s.id " +
		        	"UNION SELECT 'fpseuser', d.name, s.login FROM (domains AS d INNER JOIN fpse_users AS h ON d.id = h.dom_id) INNER JOIN sys_users AS s ON h.sys_user_id = s.id "))
            {
                while (recordset.next())
                {
                    // Creates the entry inline; this is equivalent to getDomainResourceUsage.
                    if (!domainsResourceUsage.ContainsKey(recordset[1]))
                        domainsResourceUsage[recordset[1]] = new CapabilityInfo();
                    domainsResourceUsage[recordset[1]].AddMisc(recordset[0], recordset[2]);
                }
            }
        }

        /// <summary>
        /// Each unioned count row carries its own resource key in the first column. For example, 12
        /// rows in domains become resource "resource.domains" with value 12.
        /// </summary>
        private void getLicenseResourceUsage(CapabilityInfo resourceUsage)
        {
            string query = @"SELECT 'resource.domains', count(*) FROM domains UNION " +
                           @"SELECT 'resource.accounts', count(*) FROM clients UNION " +
                           @"SELECT 'resource.aliases', count(*) FROM domain_aliases UNION " +
                           @"SELECT 'resource.webusers', count(*) FROM web_users UNION " +
                           @"SELECT 'resource.mailaccounts', count(*) FROM mail";

            using (PsaFactory.IPSARecordset rs = PsaFactory.Psafactory.psa.db.query(query))
            {
                while (rs.next())
                {
                    resourceUsage.AddResource(rs.getItem(0), rs.getItem(1));
                }
            }
        }
        /// <summary>
        /// Nothing is recorded when MigratorConfig.DumpTempDir is null; otherwise the free space
        /// reported for that directory is stored as text under resource.freespace.
        /// </summary>
        private void getFreeDiskSpace(CapabilityInfo resourceUsage)
        {
            if (MigratorConfig.DumpTempDir == null)
                return;
            long freeSpace = Legacy.Kernel.WinAPI.GetFreeDiskSpace(MigratorConfig.DumpTempDir);
            resourceUsage.AddResource("resource.freespace", freeSpace.ToString());
        }

        /// <summary>
        /// Every registered database server is recorded with its type, host, port, version and a
        /// locality flag. MSSQL hosts are checked with the SQL-specific helper, and all other types
        /// with the general host check.
        /// </summary>
        private void getDatabaseServersInfo(CapabilityInfo resourceUsage)
        {
            using (PsaFactory.IPSARecordset rs = PsaFactory.Psafactory.psa.db.query(getDatabaseServersSqlQuery()))
            {
                while (rs.next())
                {
                    string type = rs[0];
                    string host = rs[1];
                    string port = rs[2];
                    string version = rs[3];

                    bool localhost = type == "mssql" ? ixvarel.SqlUtils.IsLocalhostMSSQL(host) : ixvarel.ConnectionParameters.IsLocalhost(host);

                    resourceUsage.AddDatabaseServer(type, host, port, localhost, version);
                }
            }
        }

        /// <summary>
        /// Overrides must keep the column order type, host, port, version, because the reader uses
        /// column positions.
        /// </summary>
        protected virtual string getDatabaseServersSqlQuery()
        {
            return "SELECT type, host, port, server_version from databaseservers";
        }

        /// <summary>
        /// Each child count comes from its own subquery, so a domain with 2 mailboxes and 3
        /// aliases reports 2 and 3 respectively.
        /// </summary>
        private void getUsedDomainsChildrenCount(Dictionary<string, CapabilityInfo> domainsResourceUsage)
        {
            using (PsaFactory.IPSARecordset recordset = PsaFactory.Psafactory.psa.db.query(getUsedDomainChildrenCountSqlQuery()))
            {
                while (recordset.next())
                {
                    string domainAscName = recordset[0];

                    CapabilityInfo resourceUsage = getDomainResourceUsage(domainsResourceUsage, domainAscName);

                    // Positions follow getUsedDomainChildrenCountSqlQuery: 1 mail, 2 aliases, 3
                    // web users, 4 mail lists. Overrides of that query must keep this order.
                    resourceUsage.AddResource("resource.mailaccounts", recordset[1]);
                    resourceUsage.AddResource("resource.aliases", recordset[2]);
                    resourceUsage.AddResource("resource.webusers", recordset[3]);
                    resourceUsage.AddResource("resource.maillists", recordset[4]);
                }
            }
        }

        /// <summary>
        /// Scalar subqueries instead of joins keep exactly one row per domain, including domains
        /// whose counts are all zero.
        /// </summary>
        protected virtual string getUsedDomainChildrenCountSqlQuery()
        {
            return
                    "SELECT " +
                        "domains.name, " +
                        "(SELECT COUNT(*) FROM mail WHERE mail.dom_id = domains.id), " +
                        "(SELECT COUNT(*) FROM domain_aliases WHERE domain_aliases.dom_id = domains.id), " +
                        "(SELECT COUNT(*) FROM web_users WHERE web_users.dom_id = domains.id), " +
                        "(SELECT COUNT(*) FROM maillists WHERE maillists.dom_id = domains.id) " +
                    "FROM " +
                        "domains";
        }

        /// <summary>
        /// Adds disk_usage columns into three totals per domain: db, vhost and mail. For example,
        /// mysql_dbases 100 and mssql_dbases 50 give diskusage.db "150". Convert.ToUInt64 treats a
        /// null value as 0 and throws on negative or non-numeric text.
        /// </summary>
        private void getUsedDiskSpace(Dictionary<string, CapabilityInfo> domainsResourceUsage)
        {
            using (PsaFactory.IPSARecordset recordset = PsaFactory.Psafactory.psa.db.query(
                    "SELECT domains.name, disk_usage.* FROM (domains INNER JOIN disk_usage ON domains.id = disk_usage.dom_id)"))
            {
                while (recordset.next())
                {
                    string domainAscName = recordset[0];
                    CapabilityInfo resourceUsage = getDomainResourceUsage(domainsResourceUsage, domainAscName);

                    string[] columns;
                    UInt64 dbSize = 0;
                    // The column arrays name disk_usage columns read by name, so renaming a column
                    // in the table needs the matching change here.
                    columns = new string[] { "mysql_dbases", "mssql_dbases" };
                    foreach (string column in columns)
                        dbSize += Convert.ToUInt64(recordset.getItemByName(column));
                    resourceUsage.AddResource("diskusage.db", dbSize.ToString());
                        
                    UInt64 vhost = 0;
                    columns = new string[] { "httpdocs", "httpsdocs", "subdomains", 
                                             "web_users", "anonftp", "webapps"};

                    foreach (string column in columns)
                        vhost += Convert.ToUInt64(recordset.getItemByName(column));
                    resourceUsage.AddResource("diskusage.vhost", vhost.ToString());

                    UInt64 mail = 0;
                    columns = new string[] { "mailboxes", "maillists" };
                    foreach (string column in columns)
                        mail += Convert.ToUInt64(recordset.getItemByName(column));
                    resourceUsage.AddResource("diskusage.mail", mail.ToString());
                }
            }
        }

        /// <summary>
        /// Marks a domain as using spam filtering when any of its mailboxes has an sa_conf row with
        /// a non-empty flt_enabled. The mailbox address is rebuilt in SQL as mail_name@domain to
        /// match sa_conf.mailname.
        /// </summary>
        private void getUsedSpamFilterResource(Dictionary<string, CapabilityInfo> domainsResourceUsage)
        {
            // MySQL joins strings with CONCAT, while the other provider uses the + operator, so
            // the expression is chosen per provider.
            string concatOp = PsaFactory.Psafactory.psa.db.isMySqlProvider ? "CONCAT(m.mail_name,'@',d.name)" : "m.mail_name + '@' + d.name";

            string query = "SELECT DISTINCT d.name FROM domains d, mail m, sa_conf s WHERE" +
                            " d.id = m.dom_id AND s.mailname =  " + concatOp + " AND s.flt_enabled <> ''";

            using (PsaFactory.IPSARecordset recordset = PsaFactory.Psafactory.psa.db.query(query))
            {
                while (recordset.next())
                {
                    string domainAscName = recordset[0];
                    CapabilityInfo resourceUsage = getDomainResourceUsage(domainsResourceUsage, domainAscName);

                    resourceUsage.AddComponent("spamfilter", "true");
                }
            }
        }

        /// <summary>
        /// Get-or-create helper: returns the CapabilityInfo stored in the dictionary for the
        /// domain, adding an empty one first if needed. Changes made to the result are therefore
        /// visible through the dictionary.
        /// </summary>
        protected static CapabilityInfo getDomainResourceUsage(Dictionary<string, CapabilityInfo> domainsResourceUsage,
                                                               string domainAscName)
        {
            CapabilityInfo resourceUsage;
            if (domainsResourceUsage.ContainsKey(domainAscName))
                resourceUsage = domainsResourceUsage[domainAscName];
            else
            {
                resourceUsage = new CapabilityInfo();
                domainsResourceUsage.Add(domainAscName, resourceUsage);
            }
            return resourceUsage;
        }

        /// <summary>
        /// Each domain's webmail_type service parameter value becomes the value of its webmail
        /// component.
        /// </summary>
        private void getUsedWebmail(Dictionary<string, CapabilityInfo> domainsResourceUsage)
        {
            using (PsaFactory.IPSARecordset recordset = PsaFactory.Psafactory.psa.db.query(
                    "SELECT d.name, p.value " +
                        "FROM ((domains AS d INNER JOIN domainservices AS ds ON d.id = ds.dom_id) INNER JOIN `parameters` AS p ON ds.parameters_id = p.id) " +
                        "WHERE p.parameter = 'webmail_type'"))
            {
                while (recordset.next())
                {
                    string domainAscName = recordset[0];
                    string webmailType = recordset[1];

                    CapabilityInfo resourceUsage = getDomainResourceUsage(domainsResourceUsage, domainAscName);

                    resourceUsage.AddComponent("webmail", webmailType);
                }
            }
        }

        /// <summary>
        /// DISTINCT collapses the mailbox rows, so a domain is marked with antivirus once if any of
        /// its mailboxes has an antivir_ parameter set to 'true'.
        /// </summary>
        private void getUsedAntivirusResource(Dictionary<string, CapabilityInfo> domainsResourceUsage)
        {
            using (PsaFactory.IPSARecordset recordset = PsaFactory.Psafactory.psa.db.query(
                                "SELECT DISTINCT domains.name FROM ((domains INNER JOIN mail ON domains.id = mail.dom_id) INNER JOIN mn_param ON mail.id = mn_param.mn_id) WHERE " +
                                        "mn_param.param LIKE 'antivir_%' AND mn_param.val = 'true'"))
            {
                while (recordset.next())
                {
                    string domainAscName = recordset[0];

                    CapabilityInfo resourceUsage = getDomainResourceUsage(domainsResourceUsage, domainAscName);

                    resourceUsage.AddComponent("antivirus", "true");
                }
            }
        }

        /// <summary>
        /// Adds one component per distinct server type used by the domain's databases, named by the
        /// type with the server version as value.
        /// </summary>
        private void getUsedDbServers(Dictionary<string, CapabilityInfo> domainsResourceUsage)
        {
            using (PsaFactory.IPSARecordset recordset = PsaFactory.Psafactory.psa.db.query(
                "SELECT DISTINCT domains.name, databaseservers.type, databaseservers.server_version FROM ((domains INNER JOIN data_bases ON domains.id = data_bases.dom_id) INNER JOIN databaseservers ON data_bases.db_server_id = databaseservers.id)"))
            {
                while (recordset.next())
                {
                    string domainAscName = recordset[0];
                    string dbType = recordset[1];
                    string dbVersion = recordset[2];

                    CapabilityInfo resourceUsage = getDomainResourceUsage(domainsResourceUsage, domainAscName);

                    resourceUsage.AddComponent(dbType, dbVersion);
                }
            }
        }

        /// <summary>
        /// Two passes. First, collect ids of servers whose host the MSSQL locality helper does not
        /// recognise as local. Then count each domain's databases on those servers. When no server
        /// qualifies, the second query is skipped and no domain gets a has_remote_databases entry.
        /// </summary>
        private void getUsedRemoteDatabases(Dictionary<string, CapabilityInfo> domainsResourceUsage)
        {
            List<string> nonLocalDbServerIds = new List<string>();
            using (PsaFactory.IPSARecordset recordset = PsaFactory.Psafactory.psa.db.query(
                "SELECT id, host FROM DatabaseServers"))
            {
                while (recordset.next())
                {
                    if (!ixvarel.SqlUtils.IsLocalhostMSSQL(recordset[1]))
                    {
                        nonLocalDbServerIds.Add(recordset[0]);
                    }
                }
            }
            
            if (nonLocalDbServerIds.Count > 0)
            {
                using (PsaFactory.IPSARecordset recordset = PsaFactory.Psafactory.psa.db.query(
                    "SELECT domains.name, COUNT(data_bases.id) FROM   ((domains   LEFT JOIN data_bases ON domains.id = data_bases.dom_id)   LEFT JOIN DatabaseServers ON data_bases.db_server_id = DatabaseServers.id) WHERE DatabaseServers.id IN (" + string.Join(", ", nonLocalDbServerIds.ToArray()) + ") GROUP BY domains.name"))
                {
                    while (recordset.next())
                    {
                        string domainAscName = recordset[0];
                        CapabilityInfo resourceUsage = getDomainResourceUsage(domainsResourceUsage, domainAscName);
                        // The count comes back as text and is compared with "0" to produce "true"
                        // or "false".
                        resourceUsage.AddMisc("has_remote_databases", recordset[1] != "0" ? "true" : "false");
                    }
                }
            }
        }

        /// <summary>
        /// For every MySQL server used by some domain, connects once per host:port, reads
        /// max_allowed_packet and stores it for each such domain. For example, server id 3 stores
        /// "dbsrv.3.max_allowed_packet". A connection or query failure leaves that address out of
        /// the cache, so it is retried on each later row for that address, and those domains get no
        /// entry.
        /// </summary>
        private void getDbServerParams(Dictionary<string, CapabilityInfo> domainsResourceUsage)
        {
            using (PsaFactory.IPSARecordset recordset = PsaFactory.Psafactory.psa.db.query(
                    "SELECT DISTINCT dom.name, s.id, s.host, s.port, s.admin_login, s.admin_password " +
                    "FROM (data_bases INNER JOIN domains AS dom ON data_bases.dom_id = dom.id) INNER JOIN DatabaseServers AS s ON data_bases.db_server_id = s.id " +
                    "WHERE s.type = 'mysql'"))
            {
                // Cache keyed by "host:port", so several domains on the same server cost only one
                // connection.
                Dictionary<string, string> values = new Dictionary<string, string>();
                while (recordset.next())
                {
                    string address = recordset.getItemByName("host") + ":" + recordset.getItemByName("port");
                    if (!values.ContainsKey(address))
                    {
                        try
                        {
                            int port = Convert.ToInt32(recordset.getItemByName("port"));
                            string password = PsaFactory.Psafactory.psa.DecryptPassword(
                                recordset.getItemByName("admin_password"));
                            using (PsaFactory.IPSADatabase database = PsaFactory.Psafactory.psa.newMySqlDatabase(
                                recordset.getItemByName("host"), recordset.getItemByName("admin_login"),
                                password, port))
                            {
                                using (PsaFactory.IPSARecordset dbRecordSet = database.query(
                                        "SHOW VARIABLES LIKE 'max_allowed_packet'"))
                                {
                                    if (dbRecordSet.next())
                                    {
                                        // SHOW VARIABLES returns name and value columns, so index
                                        // 1 is the setting's value.
                                        values[address] = dbRecordSet[1];
                                    }
                                }
                            }
                        }
                        // swallow all exceptions to prevent dump from failing
                        catch (Exception)
                        { }
                    }
                    // Reached for cached and newly read addresses alike; rows whose address has no
                    // stored value add nothing.
                    if (values.ContainsKey(address))
                    {
                        CapabilityInfo resourceUsage = getDomainResourceUsage(domainsResourceUsage, 
                            recordset.getItemByName("name"));
                        resourceUsage.AddMisc("dbsrv." + recordset.getItemByName("id") + ".max_allowed_packet", 
                            values[address]);
                    }
                }
            }
        }

        /// <summary>
        /// Records scripting from each hosting row, then separately adds Tomcat usage found through
        /// web applications.
        /// </summary>
        private void getUsedScripting(Dictionary<string, CapabilityInfo> domainsResourceUsage)
        {
            using (PsaFactory.IPSARecordset recordset = PsaFactory.Psafactory.psa.db.query(getScriptingCapabilityInfoQuery()))
            {
                while (recordset.next())
                    addUsedScriptingOnDomain(domainsResourceUsage, recordset);
            }

            getUsedTomcatScripting(domainsResourceUsage);
        }

        /// <summary>
        /// Reads the hosting row by column name. Each switch whose value equals "True" (ignoring
        /// case) becomes a component carrying the row's add-on flag. PHP and ASP.NET add extra
        /// detail components. A webstat value other than "none", for example "awstats", adds a
        /// component with that name set to "true".
        /// </summary>
        protected virtual void addUsedScriptingOnDomain(Dictionary<string, CapabilityInfo> domainsResourceUsage, PsaFactory.IPSARecordset rs)
        {
            string[] scriptingSwitches = new string[] { "miva", "fp", "coldfusion", "asp", "perl", "python", "webstat", "ssi" };

            // The base query always supplies 0 here, so addOn is false unless an overriding query
            // returns 1.
            bool addOn = rs.getItemByName("is_addon") == "1";
            string domainAscName = rs[0];

            CapabilityInfo resourceUsage = getDomainResourceUsage(domainsResourceUsage, domainAscName);

            foreach (string prop in scriptingSwitches)
            {
                string val = rs.getItemByName(prop);
                if (string.Compare(val, bool.TrueString, StringComparison.OrdinalIgnoreCase) == 0)
                    resourceUsage.AddComponent(prop, val, addOn);
            }

            if (string.Compare(rs.getItemByName("php"), bool.TrueString, StringComparison.OrdinalIgnoreCase) == 0)
            {
                addUsedPhpScriptingOnDomain(resourceUsage, rs);
            }

            if (string.Compare(rs.getItemByName("asp_dot_net"), bool.TrueString, StringComparison.OrdinalIgnoreCase) == 0)
            {
                resourceUsage.AddComponent("asp_dot_net", rs.getItemByName("asp_dot_net"), addOn);
                resourceUsage.AddComponent("managed_runtime_version", rs.getItemByName("managed_runtime_version"), addOn);
            }

            if (string.Compare(rs.getItemByName("webstat"), "none", StringComparison.OrdinalIgnoreCase) != 0)
                resourceUsage.AddComponent(rs.getItemByName("webstat"), "true", addOn);
        }

        /// <summary>
        /// All three PHP components are added with the add-on flag true regardless of the row's
        /// is_addon value; derived classes can override this.
        /// </summary>
        protected virtual void addUsedPhpScriptingOnDomain(CapabilityInfo resourceUsage, PsaFactory.IPSARecordset rs)
        {
            resourceUsage.AddComponent("php", rs.getItemByName("php"), true);
            resourceUsage.AddComponent("php_version", rs.getItemByName("php_version"), true);
            resourceUsage.AddComponent("php_handler_type", rs.getItemByName("php_handler_type"), true);
        }

        /// <summary>
        /// Empty by default; derived classes override it to add server-level PHP information.
        /// </summary>
        protected virtual void addUsedPhpScriptingOnServer(CapabilityInfo resourceUsage)
        {
        }

        /// <summary>
        /// Each installed component becomes "package.&lt;name&gt;" with its version; rows whose
        /// version is 'not_installed' are skipped.
        /// </summary>
        protected virtual void addSoftwarePackages(CapabilityInfo resourceUsage)
        {
            string query = "SELECT name, version FROM Components WHERE version <> 'not_installed'";
            using (PsaFactory.IPSARecordset rs = PsaFactory.Psafactory.psa.db.query(query))
            {
                while (rs.next())
                {
                    resourceUsage.AddComponent("package." + rs.getItemByName("name"), rs.getItemByName("version"));
                }
            }
        }

        /// <summary>
        /// Marks domains named by getUsedTomcatScriptingQuery with a tomcat component.
        /// </summary>
        private void getUsedTomcatScripting(Dictionary<string, CapabilityInfo> domainsResourceUsage)
        {
            string query = getUsedTomcatScriptingQuery();

            using (PsaFactory.IPSARecordset recordset = PsaFactory.Psafactory.psa.db.query(query))
            {
                while (recordset.next())
                {
                    string domainAscName = recordset[0];
                    CapabilityInfo resourceUsage = getDomainResourceUsage(domainsResourceUsage, domainAscName);
                    resourceUsage.AddComponent("tomcat", "true");
                }
            }
        }

        /// <summary>
        /// The first branch names domains with their own webspace (webspace_id 0) that have Tomcat
        /// web applications. The second names the owning webspace domain for Tomcat apps on domains
        /// inside another webspace, so usage is counted against the owner.
        /// </summary>
        protected virtual string getUsedTomcatScriptingQuery()
        {
            return "SELECT DISTINCT d.name FROM (webapps wa INNER JOIN DomainServices ds ON wa.domain_service_id=ds.`id`) INNER JOIN domains d ON ds.dom_id=d.`id` WHERE ds.`type`='tomcat' AND d.webspace_id = 0 " +
                   "UNION SELECT DISTINCT p.name FROM ((webapps wa INNER JOIN DomainServices ds ON wa.domain_service_id=ds.`id`) INNER JOIN domains d ON ds.dom_id=d.`id`) INNER JOIN domains as p ON d.webspace_id = p.`id` WHERE ds.`type`='tomcat'";
        }

        /// <summary>
        /// hosting.* supplies the columns read by name in addUsedScriptingOnDomain, and is_addon is
        /// fixed at 0; overrides must return the same columns.
        /// </summary>
        protected virtual string getScriptingCapabilityInfoQuery()
        {
            return "SELECT domains.name, 0 AS is_addon, hosting.* FROM (domains INNER JOIN hosting ON domains.id = hosting.dom_id)";
        }

        /// <summary>
        /// Only the first row is checked: one AXFR template record with a non-empty opt sets the
        /// server-wide AXFR flag.
        /// </summary>
        private void getAxfrNetworksUsageInTemplate(CapabilityInfo serverResourceUsage)
        {
            using (PsaFactory.IPSARecordset recordset = PsaFactory.Psafactory.psa.db.query(
                                "SELECT `id` FROM dns_recs_t WHERE `type` = 'AXFR' AND opt <> ''"))
            {
                if (recordset.next())
                {
                    serverResourceUsage.AddMisc("AXFR", "true");
                }
            }
        }

        /// <summary>
        /// Each matching DNS record adds AXFR to its domain. Domains with several such records
        /// simply repeat the same misc call.
        /// </summary>
        private void getAxfrNetworksUsageInDnsZone(Dictionary<string, CapabilityInfo> domainsResourceUsage)
        {
            using (PsaFactory.IPSARecordset recordset = PsaFactory.Psafactory.psa.db.query(
                                "SELECT d.name FROM (domains AS d INNER JOIN dns_zone AS dz ON d.dns_zone_id = dz.id) INNER JOIN dns_recs as dr ON dz.id = dr.dns_zone_id WHERE dr.`type` = 'AXFR' AND dr.opt <> ''"))
            {
                while (recordset.next())
                {
                    string domainAscName = recordset[0];
                    CapabilityInfo resourceUsage = getDomainResourceUsage(domainsResourceUsage, domainAscName);
                    
                    resourceUsage.AddMisc("AXFR", "true");
                }
            }
        }
    }
}
