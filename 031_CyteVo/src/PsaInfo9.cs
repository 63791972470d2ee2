using ForeignMigratorCore;
using PsaFactory;
using psadumpagent;

namespace CyteVo
{
    /// <summary>
    /// PSA v9 class.
    /// </summary>
    public class PsaInfo9<TDumpEnv> : PsaInfo<TDumpEnv> where TDumpEnv : DumpEnv
    {
        /// <summary>
        /// Init the class.
        /// </summary>
        /// <param name="parameters">Input parameters</param>
        public PsaInfo9(MigrationParameters parameters) : base(parameters)
        {
        }

        /// <summary>
        /// Query to get html java scripting info.
        /// Over-loaded in inherited classes
        /// </summary>
        /// <returns>SQL query to get used tomcat scripting.</returns>
        protected override string getUsedTomcatScriptingQuery() {
            // Counts domains that have a web app under a DomainServices entry of type tomcat;
            // DISTINCT lists each domain once whatever its number of apps.
            return ("SELECT DISTINCT d.name FROM (webapps wa INNER JOIN DomainServices ds ON wa.domain_service_id=ds.`id`) INNER JOIN domains d ON ds.dom_id=d.`id` WHERE ds.`type`='tomcat'");
        }
    }
}
