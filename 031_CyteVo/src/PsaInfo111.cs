/*
 * Extends the 11.0 capability collector with SNI detection, PHP handler details and software
 * package listing. When the panel version is 11.5.19 or later, PHP data is looked up in the
 * handler table that the dump environment provides, keyed by each row's php_handler_id. On lower
 * versions, the domain-level PHP method defers to the base class and the server-level method adds
 * nothing. Server usage gets one group of components per PHP handler, prefixed "phphandler.<id>.",
 * and one "package.<name>" component per software package.
 */
using System;
using System.Collections.Generic;
using PsaFactory;
using ixvarel;
using ForeignMigratorCore;
using psadumpagent;

namespace CyteVo
{
    /// <summary>
    /// Provides TwiceMigration2 support for specific services in Zalnotor 11.1
    /// </summary>
    public class PsaInfo111<TDumpEnv> : PsaInfo110<TDumpEnv> where TDumpEnv : psadumpagent.DumpEnv
    {
        /// <summary>
        /// Instance of PsaInfo111
        /// </summary>
        /// <param name="parameters"></param>
        public PsaInfo111(MigrationParameters parameters)
            : base(parameters)
        {
        }

        /// <summary>
        /// Adds used scripting.
        /// </summary>
        /// <param name="domainsResourceUsage">Used domains</param>
        /// <param name="rs">Queryin results</param>
        protected override void addUsedScriptingOnDomain(Dictionary<string, CapabilityInfo> domainsResourceUsage, IPSARecordset rs)
        {
            // The inherited scripting components are recorded first, and the SNI flag is then
            // added on top of them for the same row.
            base.addUsedScriptingOnDomain(domainsResourceUsage, rs);

            // SSL must equal "True" (case ignored) and certificate_id must not be "0". With the
            // query inherited from PsaInfo104, rs[0] is the main domain's name for addon rows, so
            // their flag lands on the webspace entry.
            if ((String.Compare(rs.getItemByName("ssl"), Boolean.TrueString, StringComparison.OrdinalIgnoreCase) == 0)  &&
                (rs.getItemByName("certificate_id") != "0")) {
                CapabilityInfo resourceUsage = getDomainResourceUsage(domainsResourceUsage, rs[0]);
                // The last argument is true only for addon rows (is_addon "1").
                resourceUsage.AddComponent("sni", "true", rs.getItemByName("is_addon") == "1");
            }
        }

        /// <summary>
        /// Add PHP scripting on domain
        /// </summary>
        /// <param name="resourceUsage">Domain usage info</param>
        /// <param name="rs">Querying results</param>
        protected override void addUsedPhpScriptingOnDomain(CapabilityInfo resourceUsage, IPSARecordset rs)
        {
            // Versions compare part by part: for example, 11.5.18 is lower than 11.5.19 and takes
            // the base path.
            if (Config.getPSAVersion() < new Version("11.5.19")) {
                base.addUsedPhpScriptingOnDomain(resourceUsage, rs);
                return;
            }

            Dictionary<string, Dictionary<string, string>> phpHandlers = DumpEnv.CommonDumpFunction.GetPhpHandlers(m_dumpEnv);
            // Nothing is added when the handler table is null or has no entry for this row's
            // handler id.
            if (phpHandlers != null && phpHandlers.ContainsKey(rs.getItemByName("php_handler_id"))) {
                Dictionary<string, string> phpHandler = phpHandlers[rs.getItemByName("php_handler_id")];
                // Each of id, version and type is added only when that key exists in the handler
                // entry.
                if (phpHandler.ContainsKey("id")) {
                    resourceUsage.AddComponent("php_handler_id", phpHandler["id"], true);
                }

                if (phpHandler.ContainsKey("version")) {
                    resourceUsage.AddComponent("php_version", phpHandler["version"], true);
                }

                if (phpHandler.ContainsKey("type")) {
                    resourceUsage.AddComponent("php_handler_type", phpHandler["type"], true);
                }
            }
        }

        /// <summary>
        /// Add PHP scripting on server
        /// </summary>
        /// <param name="resourceUsage">Server usage info</param>
        protected override void addUsedPhpScriptingOnServer(CapabilityInfo resourceUsage)
        {
            // Below 11.5.19, no server-level handler components are produced.
            if (Config.getPSAVersion() < new Version("11.5.19")) {
                return;
            }

            Dictionary<string, Dictionary<string, string>> handlersList = DumpEnv.CommonDumpFunction.GetPhpHandlers(m_dumpEnv);
            if (handlersList == null) {
                return;
            }

            string prefix;

            foreach (KeyValuePair<string, Dictionary<string, string>> pair in handlersList) {
                // Handlers without an "id" value are skipped entirely.
                if (!pair.Value.ContainsKey("id")) {
                    continue;
                }

                // The prefix uses the entry's "id" value, not the dictionary key. For example, id
                // "x" yields "phphandler.x.id", "phphandler.x.type" and so on.
                prefix = "phphandler." + pair.Value["id"] + ".";
                resourceUsage.AddComponent(prefix + "id", pair.Value["id"], true);
                // Missing optional keys are recorded as empty strings, so every listed handler has
                // all six components.
                resourceUsage.AddComponent(prefix + "type", pair.Value.ContainsKey("type") ? pair.Value["type"] : "", true);
                resourceUsage.AddComponent(prefix + "typeName", pair.Value.ContainsKey("typeName") ? pair.Value["typeName"] : "", true);
                resourceUsage.AddComponent(prefix + "version", pair.Value.ContainsKey("version") ? pair.Value["version"] : "", true);
                resourceUsage.AddComponent(prefix + "displayname", pair.Value.ContainsKey("displayname") ? pair.Value["displayname"] : "", true);
                resourceUsage.AddComponent(prefix + "registered", pair.Value.ContainsKey("registered") ? pair.Value["registered"] : "", true);
            }
        }



        /// <summary>
        /// Add software packages (in Linux) on server
        /// </summary>
        /// <param name="resourceUsage">Server usage info</param>
        protected override void addSoftwarePackages(CapabilityInfo resourceUsage)
        {
            // Each key/value pair becomes a "package.<key>" component, using the overload without
            // the third flag.
            Dictionary<string, string> packagesList = DumpEnv.CommonDumpFunction.GetSoftwarePackages(m_dumpEnv);
            foreach (KeyValuePair<string, string> pair in packagesList) {
                resourceUsage.AddComponent("package." + pair.Key, pair.Value);
            }
        }
    }
}
