/*
 * Adds outgoing-mail limit flags and WordPress presence to the 12.0 resource usage collection.
 * fillResourceUsage runs the inherited pass first and then three queries, each flagging a domain
 * entry fetched through getDomainResourceUsage. Finally it calls getUsedWpInstances, which reads
 * m_domainsResourceUsage by direct indexing. The WordPress query sits behind a virtual method so
 * that subclasses can replace it.
 */
using System;
using PsaFactory;
using psadumpagent;
using ForeignMigratorCore;

namespace CyteVo
{
    /// <summary>
    /// Provides TwiceMigration2 support for specific services in Zalnotor 12.0
    /// </summary>
    public class PsaInfo120<TDumpEnv> : PsaInfo111<TDumpEnv> where TDumpEnv : DumpEnv
    {
        /// <summary>
        /// Instance of PsaInfo120
        /// </summary>
        /// <param name="parameters">app's parameters</param>
        public PsaInfo120(MigrationParameters parameters)
            : base(parameters)
        {
        }

        /// <summary>
        /// Filling resources
        /// </summary>
        /// <param name="dumpMode">Specified dump mode</param>
        protected override void fillResourceUsage(DumpConfigurationMode dumpMode)
        {
            // The base pass runs first, so the entries it builds already exist when the limit
            // flags and WordPress values are added.
            base.fillResourceUsage(dumpMode);

            /*
             * Limit Outgoing Messages
             */
            using (IPSARecordset outgoingMessagesSeveralLimitRs = PsaFactory.Psafactory.psa.db.query("" +
                "SELECT d.name, sp.name " +
                "FROM SubscriptionProperties AS sp INNER JOIN Subscriptions AS s ON s.id = sp.subscription_id INNER JOIN domains AS d ON d.id = s.object_id AND s.object_type = 'domain' " +
                "WHERE sp.name LIKE 'outgoing_messages_%' AND sp.value <> 'default' AND sp.value <> ''")) {

                // Subscription-level limits: the component name is the property name itself
                // (matching 'outgoing_messages_%'). Values of 'default' or empty are excluded.
                while (outgoingMessagesSeveralLimitRs.next()) {
                    CapabilityInfo resourceUsage = getDomainResourceUsage(m_domainsResourceUsage, outgoingMessagesSeveralLimitRs[0]);
                    resourceUsage.AddComponent(outgoingMessagesSeveralLimitRs[1], "true");
                }
            }


            // Domain-level limits are reported under the webspace (ws) that owns the domain.
            // DISTINCT makes each webspace appear once, even if several of its domains set the
            // parameter.
            using (IPSARecordset outgoingMessagesDomainLimitRs = PsaFactory.Psafactory.psa.db.query("" +
                "SELECT DISTINCT ws.name " +
                "FROM Parameters AS p INNER JOIN DomainServices AS ds ON p.id = ds.parameters_id INNER JOIN domains AS d ON d.id = ds.dom_id INNER JOIN domains AS ws ON d.webspace_id = ws.id " +
                "WHERE p.parameter = 'outgoing_messages_limit' AND p.value <> 'default' AND p.value <> ''")) {

                while (outgoingMessagesDomainLimitRs.next()) {
                    CapabilityInfo resourceUsage = getDomainResourceUsage(m_domainsResourceUsage, outgoingMessagesDomainLimitRs[0]);
                    resourceUsage.AddComponent("outgoing_messages_domain_limit", "true");
                }
            }


            // Mailbox-level limits have no DISTINCT, so a webspace with several limited mailboxes
            // comes back once per mailbox and sets the same component repeatedly.
            using (IPSARecordset outgoingMessagesMboxLimitRs = PsaFactory.Psafactory.psa.db.query("" +
                "SELECT ws.name " +
                "FROM mn_param AS mp INNER JOIN mail AS m ON mp.mn_id = m.id INNER JOIN domains AS d ON m.dom_id = d.id INNER JOIN domains AS ws ON d.webspace_id = ws.id " +
                "WHERE mp.param = 'outgoing_messages_limit' AND mp.val <> 'default' AND mp.val <> ''")) {

                while (outgoingMessagesMboxLimitRs.next()) {
                    CapabilityInfo resourceUsage = getDomainResourceUsage(m_domainsResourceUsage, outgoingMessagesMboxLimitRs[0]);
                    resourceUsage.AddComponent("outgoing_messages_mbox_limit", "true");
                }
            }

            /*
             * WordPress instances
             */
            getUsedWpInstances(m_domainsResourceUsage);
        }

        /// <summary>
        /// Get used WordPress instances
        /// </summary>
        /// <param name="domainsResourceUsage">Domains resource usage</param>
        private void getUsedWpInstances(System.Collections.Generic.Dictionary<string, CapabilityInfo> domainsResourceUsage)
        {
            using (IPSARecordset rs = PsaFactory.Psafactory.psa.db.query(getUsedWpInstancesSqlQuery())) {
                while (rs.next()) {
                    int resultsCount = 0;
                    string hasWpInstancesValue = "false";

                    // A value that fails to parse leaves resultsCount at 0. For example, "3" gives
                    // "true", while "0" or a non-number gives "false".
                    Int32.TryParse(rs[1], out resultsCount);

                    if (resultsCount > 0) {
                        hasWpInstancesValue = "true";
                    }

                    // Indexes m_domainsResourceUsage directly, unlike getDomainResourceUsage, so
                    // each returned name must already have an entry. Dictionary's indexer throws
                    // KeyNotFoundException otherwise.
                    m_domainsResourceUsage[rs[0]].AddMisc("hasWordPressInstances", hasWpInstancesValue);
                }
            }
        }

        /// <summary>
        /// Get SQL query used to get WordPress instances
        /// </summary>
        /// <returns>SQL query</returns>
        protected virtual string getUsedWpInstancesSqlQuery()
        {
            // The inner joins return only domains with at least one WordPress instance, one row
            // per domain name. Domains without instances get no hasWordPressInstances value at
            // all.
            return ("SELECT d.name, count(wp.id) " + "FROM WordpressInstances AS wp INNER JOIN Subscriptions AS s ON (s.id = wp.subscriptionId) INNER JOIN domains AS d ON (s.object_id = d.id AND s.object_type='domain') " + "GROUP BY d.name");
        }
    }
}
