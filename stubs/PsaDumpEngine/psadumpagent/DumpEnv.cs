// Stand-in for the panel's dump engine (psadumpagent): the environment of one dump. It opens the psa
// database through Psafactory, reads the panel's structure, keeps the selection, logs (into the
// ixvarel logger and the dump's own log) and runs the agent, whose dump it writes with
// XmlSerializer into the session folder.
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Text;
using System.Xml.Serialization;
using System.Xml.XPath;
using ixvarel;
using psadumpschema;
using PsaFactory;
using Logger = ixvarel.Logger.Logger;

namespace psadumpagent
{
    public abstract class DumpEnv : IDisposable
    {
        public const string DumpFileName = "dump.xml";
        private const string c_logFileName = "psadump.log";
        private const string c_resultFileName = "dump-result.xml";

        protected DumpParams m_params;
        private readonly PSASQLDatabase m_db;
        private readonly PsaStructure m_psaStructure;
        private readonly List<string> m_excludedResellers = new List<string>();
        private readonly List<string> m_excludedClients = new List<string>();
        private readonly List<string> m_excludedDomains = new List<string>();
        private readonly List<Exception> m_errors = new List<Exception>();
        private readonly StringBuilder m_log = new StringBuilder();
        private bool? m_securePasswords;

        /// <summary>Database servers the migration manager has registered, as it describes them.</summary>
        public string remoteDbServers;

        public bool OnlyMail { get; set; }
        public bool OnlyHosting { get; set; }
        public bool OnlyDatabase { get; set; }

        public DumpEnv(DumpParams _params)
        {
            m_params = _params;
            m_db = new PSASQLDatabase(Psafactory.psa.db);
            m_psaStructure = getPsaStructure();
        }

        public DumpParams Params
        {
            get { return m_params; }
        }

        public PSASQLDatabase db
        {
            get { return m_db; }
        }

        public PsaStructure PsaStructure
        {
            get { return m_psaStructure; }
        }

        public bool ConfigurationOnly
        {
            get { return m_params.ConfigurationOnly; }
        }

        public string VHostDir
        {
            get { return psacommon.PSAConfig.VHostsRootDirectory; }
        }

        public bool IsSecurePasswords
        {
            get
            {
                if (!m_securePasswords.HasValue)
                {
                    m_securePasswords = getSecurePasswordsMode();
                }
                return m_securePasswords.Value;
            }
        }

        protected abstract PsaStructure getPsaStructure();

        /// <summary>
        /// The agent of the panel's version; by default the one for version 9.
        /// </summary>
        protected virtual PsaDumpagent getPsaDumpagent(FileNameStructureCreator fsCreator)
        {
            return new psa9dumpagent.Psa9DumpAgent(this, fsCreator);
        }

        protected virtual FileNameStructureCreator getFileStructureCreator()
        {
            return new FileNameStructureCreator(m_params.m_backupProfileName, m_params.m_backupProfileId);
        }

        protected virtual bool getSecurePasswordsMode()
        {
            return false;
        }

        public virtual string GetDomainWwwRootDir(string domainName)
        {
            return Path.Combine(VHostDir, domainName, "httpdocs");
        }

        public virtual string getSubDomainWwwRootDir(string domainName, string subDomainName)
        {
            return Path.Combine(VHostDir, domainName, "subdomains", subDomainName, "httpdocs");
        }

        public virtual string GetDomainCgiBinDir(string domainName)
        {
            return Path.Combine(VHostDir, domainName, "cgi-bin");
        }

        public virtual string GetSiteAppDistrDirectory(string PackageName)
        {
            return Path.Combine(CommonEnv.RootDir, "var", "siteapps", PackageName);
        }

        /// <summary>
        /// Told to the user when a site's content is not where the panel puts it.
        /// </summary>
        public virtual string getReconfigureWebSiteMessage(string webSiteName)
        {
            return string.Format("The site {0} may be absent on the web server.", webSiteName);
        }

        /// <summary>
        /// The size of the content to dump, in bytes, where the version can tell it; 0 otherwise.
        /// </summary>
        public virtual UInt64 CalculateBackupSize()
        {
            return 0;
        }

        public void SelectResellers(string[] resellers)
        {
            m_params.Resellers = selectAccounts(resellers, m_psaStructure.GetResellers(), "resellers");
        }

        public void SelectClients(string[] clients)
        {
            List<string> allClients = new List<string>();
            foreach (string account in m_psaStructure.GetAllAccounts())
            {
                if (m_psaStructure.IsClient(account))
                {
                    allClients.Add(account);
                }
            }
            m_params.Clients = selectAccounts(clients, allClients.ToArray(), "clients");
        }

        /// <summary>
        /// An empty or null list selects every domain; names the panel doesn't know are an error.
        /// </summary>
        public virtual void SelectDomains(string[] domains)
        {
            m_params.Domains.Clear();
            m_params.Domains.AddRange(selectAccounts(domains, m_psaStructure.GetAllDomains(), "domains"));
        }

        private List<string> selectAccounts(string[] names, string[] known, string kind)
        {
            if (names == null || names.Length == 0)
            {
                return new List<string>(known);
            }
            List<string> selected = new List<string>();
            List<string> unknown = new List<string>();
            foreach (string name in names)
            {
                (Array.IndexOf(known, name) >= 0 ? selected : unknown).Add(name);
            }
            if (unknown.Count > 0)
            {
                onError(new ApplicationException(string.Format("The following {0} were not found on the host: {1}", kind, string.Join(",", unknown.ToArray()))));
            }
            return selected;
        }

        public void ExcludeResellers(string[] resellers)
        {
            m_excludedResellers.AddRange(resellers);
        }

        public void ExcludeClients(string[] clients)
        {
            m_excludedClients.AddRange(clients);
        }

        public void ExcludeDomains(string[] domains)
        {
            m_excludedDomains.AddRange(domains);
        }

        /// <summary>
        /// Drops the excluded resellers from the list.
        /// </summary>
        public void FilterReselers(List<string> resellers)
        {
            resellers.RemoveAll(m_excludedResellers.Contains);
        }

        public void FilterClients(List<string> clients)
        {
            clients.RemoveAll(m_excludedClients.Contains);
        }

        public void FilterDomains(List<string> domains)
        {
            domains.RemoveAll(m_excludedDomains.Contains);
        }

        /// <summary>
        /// Makes the dump of the selection into the session folder, with its log beside it. Errors
        /// reported during the dump don't stop it; if there were any, it throws at the end.
        /// </summary>
        public void Dump()
        {
            try
            {
                PsaDumpagent agent = getPsaDumpagent(getFileStructureCreator());
                addDebug(string.Format("Dump {0} of about {1} bytes of content", agent.getDumpVersion(), CalculateBackupSize()));
                MigrationDump dump = agent.dump();
                Directory.CreateDirectory(m_params.m_sessionPath);
                using (FileStream stream = File.Create(Path.Combine(m_params.m_sessionPath, DumpFileName)))
                {
                    new XmlSerializer(typeof(MigrationDump)).Serialize(stream, dump);
                }
            }
            finally
            {
                if (Directory.Exists(m_params.m_sessionPath))
                {
                    File.WriteAllText(getPsaDumpLogPath(), m_log.ToString());
                }
            }
            if (m_errors.Count > 0)
            {
                throw new ApplicationException(string.Format("The dump has {0} error(s); the first: {1}", m_errors.Count, m_errors[0].Message), m_errors[0]);
            }
        }

        public string getPsaDumpLogPath()
        {
            return Path.Combine(m_params.m_sessionPath ?? Path.GetTempPath(), c_logFileName);
        }

        /// <summary>
        /// Leaves the outcome of a dump in its session folder for the migration manager.
        /// </summary>
        public static void writeExecuteResult(string sessionPath, bool failed)
        {
            File.WriteAllText(Path.Combine(sessionPath, c_resultFileName),
                string.Format("<execution-result status=\"{0}\"/>", failed ? "error" : "success"));
        }

        /// <summary>
        /// Runs one of the panel's command-line utilities (bin\NAME.exe under its folder); an option
        /// with a null value is a switch. A non-zero exit throws with the utility's output.
        /// </summary>
        public ExecUtils.ExecResult execApiCli(string utilityName, Dictionary<string, string> arguments)
        {
            StringBuilder args = new StringBuilder();
            foreach (KeyValuePair<string, string> argument in arguments)
            {
                args.Append(' ').Append(ExecUtils.escapeCmdArgument(argument.Key));
                if (argument.Value != null)
                {
                    args.Append(' ').Append(ExecUtils.escapeCmdArgument(argument.Value));
                }
            }
            ProcessStartInfo startInfo = new ProcessStartInfo(Path.Combine(CommonEnv.RootDir, "bin", utilityName + ".exe"), args.ToString().Trim());
            startInfo.UseShellExecute = false;
            startInfo.RedirectStandardOutput = true;
            startInfo.CreateNoWindow = true;
            startInfo.StandardOutputEncoding = Encoding.UTF8;
            addDebug("Run utility " + startInfo.FileName, startInfo.Arguments);
            ExecUtils.ExecResult result = new ExecUtils.ExecResult();
            using (Process process = Process.Start(startInfo))
            {
                result.OutputString = process.StandardOutput.ReadToEnd();
                process.WaitForExit();
                result.ExitCode = process.ExitCode;
            }
            if (result.ExitCode != 0)
            {
                throw new ApplicationException(string.Format("Utility {0} failed with code {1}: {2}", utilityName, result.ExitCode, result.OutputString));
            }
            return result;
        }

        public void addDebug(string message)
        {
            addDebug(message, null);
        }

        public void addDebug(string message, string details)
        {
            log("Debug", message, details);
            Logger.Debug(message, details);
        }

        public void addWarning(string message)
        {
            addWarning(message, null);
        }

        public void addWarning(string message, string details)
        {
            log("Warning", message, details);
            Logger.Warning(message, details);
        }

        public void addError(string message)
        {
            addError(message, null);
        }

        public void addError(string message, string details)
        {
            log("Error", message, details);
            Logger.Error(message, details);
        }

        public void ignoreException(Exception e)
        {
            addDebug("Exception ignored: " + e.Message, e.ToString());
        }

        /// <summary>
        /// An InformationalException is logged as a warning; any other error is logged and counted,
        /// and the dump goes on.
        /// </summary>
        public void onError(Exception e)
        {
            if (e is InformationalException)
            {
                addWarning(e.Message);
                return;
            }
            addError(e.Message, e.ToString());
            m_errors.Add(e);
        }

        public void onError(string message, Exception e)
        {
            onError(e is InformationalException ? e : new ApplicationException(string.Format("{0}: {1}", message, e.Message), e));
        }

        private void log(string level, string message, string details)
        {
            m_log.AppendFormat("[{0:yyyy-MM-dd HH:mm:ss}] {1}: {2}", DateTime.Now, level, message);
            if (!string.IsNullOrEmpty(details))
            {
                m_log.AppendFormat(" ( {0} )", details);
            }
            m_log.AppendLine();
        }

        /// <summary>
        /// The psa database belongs to Psafactory and stays open for the next environment.
        /// </summary>
        public void Dispose()
        {
        }

        /// <summary>
        /// Facts of the panel that the capability info reports.
        /// </summary>
        public static class CommonDumpFunction
        {
            /// <summary>
            /// The PHP handlers the panel's php_handler utility lists, by id, each as its fields by
            /// name; null where the utility can't tell.
            /// </summary>
            public static Dictionary<string, Dictionary<string, string>> GetPhpHandlers(DumpEnv env)
            {
                try
                {
                    string output = env.execApiCli("php_handler", new Dictionary<string, string>() { { "--list", null } }).OutputString;
                    Dictionary<string, Dictionary<string, string>> handlers = new Dictionary<string, Dictionary<string, string>>();
                    XPathNavigator root = new XPathDocument(new StringReader(output)).CreateNavigator();
                    foreach (XPathNavigator handler in root.Select("/*/handler"))
                    {
                        Dictionary<string, string> fields = new Dictionary<string, string>();
                        foreach (XPathNavigator field in handler.SelectChildren(XPathNodeType.Element))
                        {
                            fields[field.Name] = field.Value;
                        }
                        if (fields.ContainsKey("id"))
                        {
                            handlers[fields["id"]] = fields;
                        }
                    }
                    return handlers;
                }
                catch (Exception e)
                {
                    env.ignoreException(e);
                    return null;
                }
            }

            /// <summary>
            /// The installed components by name with their versions.
            /// </summary>
            public static Dictionary<string, string> GetSoftwarePackages(DumpEnv env)
            {
                Dictionary<string, string> packages = new Dictionary<string, string>();
                using (PSASQLRecordSet rs = env.db.query("SELECT name, version FROM Components WHERE version <> 'not_installed'"))
                {
                    while (rs.next())
                    {
                        packages[rs["name"]] = rs["version"];
                    }
                }
                return packages;
            }
        }
    }
}
