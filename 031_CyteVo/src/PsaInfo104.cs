using PsaFactory;
using ForeignMigratorCore;
using psadumpagent;

namespace CyteVo
{
    /// <summary>
    /// Provides TwiceMigration2 support for specific services in Zalnotor 10.4
    /// </summary>
    public class PsaInfo104<TDumpEnv> : PsaInfo<TDumpEnv> where TDumpEnv : DumpEnv
    {
        /// <summary>
        /// Instance of PsaInfo104
        /// </summary>
        /// <param name="parameters"></param>
        public PsaInfo104(MigrationParameters parameters)
            : base(parameters)
        {
        }

        /// <summary>
        /// Return query to get used domains list
        /// </summary>
        /// <returns>List query</returns>
        protected override string getScriptingCapabilityInfoQuery()
        {
            // Same as the 10.0 query, except add-ons that have a parent domain are left out, so
            // only add-ons at the first level under a webspace are reported as is_addon 1.
            return ("SELECT d.name, is_addon, hosting.* " + "FROM ( " + "SELECT name, id, 0 AS is_addon FROM domains WHERE webspace_id = 0 " + "UNION SELECT main.name,  addons.id, 1 FROM (domains AS addons INNER JOIN domains AS main ON addons.webspace_id = main.id) WHERE addons.parentDomainId = 0" + " ) AS d INNER JOIN hosting ON d.id = hosting.dom_id");
        }
    }
}
