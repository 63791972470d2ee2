using System.Collections.Generic;
using PsaFactory;
using ixvarel;
using ForeignMigratorCore;
using psadumpagent;

namespace CyteVo
{
    /// <summary>
    /// Provides TwiceMigration2 support for specific services in Zalnotor 11.0
    /// </summary>
    public class PsaInfo110<TDumpEnv> : PsaInfo104<TDumpEnv> where TDumpEnv : DumpEnv
    {
        /// <summary>
        /// Instance of PsaInfo110
        /// </summary>
        /// <param name="parameters"></param>
        public PsaInfo110(MigrationParameters parameters)
            : base(parameters)
        {
        }

        /// <summary>
        /// Get IIS app pool (for Windows servers only)
        /// </summary>
        /// <param name="domainsResourceUsage">Domains resource usage</param>
        protected override void getIisAppPool(Dictionary<string, CapabilityInfo> domainsResourceUsage)
        {
            // Only pools owned by a domain are read; DISTINCT keeps a domain that is linked to
            // several pools from being reported more than once.
            using(IPSARecordset rs = PsaFactory.Psafactory.psa.db.query("SELECT DISTINCT d.name " +
                "FROM (iisapppools iap INNER JOIN iisapppooldomains iapd ON iap.id = iapd.poolId) INNER JOIN domains d ON d.id = iapd.domainId " +
                "WHERE iap.ownerType='domain'")) {
                while(rs.next()) {
                    // The entry is fetched or created by the domain name in column 0, so a domain
                    // without any scripting row still gets an iis_app_pool flag.
                    CapabilityInfo domainResourceUsage = getDomainResourceUsage(domainsResourceUsage, rs[0]);
                    domainResourceUsage.AddMisc("iis_app_pool", "true");
                }
            }
        }
    }
}
