using PsaFactory;
using ForeignMigratorCore;
using psadumpagent;

namespace CyteVo
{
    /// <summary>
    /// Provides TwiceMigration2 support for specific services in Zalnotor 10.0
    /// </summary>
    public class PsaInfo100<TDumpEnv> : PsaInfo<TDumpEnv> where TDumpEnv : DumpEnv
    {
        /// <summary>
        /// Instance of PsaInfo100
        /// </summary>
        /// <param name="parameters"></param>
        public PsaInfo100(MigrationParameters parameters)
            : base(parameters)
        {
        }

        /// <summary>
        /// Return query to get used domains list
        /// </summary>
        /// <returns>List query</returns>
        protected override string getScriptingCapabilityInfoQuery()
        {
            // Rows with webspace_id 0 are listed under their own name with is_addon 0; add-on
            // domains are listed under the name of the webspace they belong to with is_addon 1, so
            // their hosting rows are counted against that webspace.
            return ("SELECT d.name, is_addon, hosting.* " + "FROM ( " + "SELECT name, id, 0 AS is_addon FROM domains WHERE webspace_id = 0 " + "UNION SELECT main.name,  addons.id, 1 FROM (domains AS addons INNER JOIN domains AS main ON addons.webspace_id = main.id)" + " ) AS d INNER JOIN hosting ON d.id = hosting.dom_id");
        }
    }
}
