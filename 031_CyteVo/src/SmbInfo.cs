using PsaFactory;
using ForeignMigratorCore;
using psadumpagent;

namespace CyteVo
{
    /// <summary>
    /// SBM PSA class.
    /// </summary>
    public class SmbInfo<TDumpEnv> : PsaInfo<TDumpEnv> where TDumpEnv : DumpEnv
    {
        /// <summary>
        /// Init the class.
        /// </summary>
        /// <param name="parameters">Input parameters</param>
        public SmbInfo(MigrationParameters parameters) : base(parameters)
        {
        }

        /// <summary>
        /// Return SQL query to get domain children count
        /// </summary>
        /// <returns>SQL query</returns>
        /// <remarks>
        /// Return list of domains without .htm pages, because SBM doesn't have them.
        /// </remarks>
        protected override string getUsedDomainChildrenCountSqlQuery() {
            // The mail lists are matched by the "@domain" suffix of their name rather than by an
            // ID. Each COUNT is taken in its own subquery, so it is a separate total.
            return ("SELECT domains.name, " + "(SELECT COUNT(*) FROM mail WHERE mail.dom_id = domains.id), " + "(SELECT COUNT(*) FROM domain_aliases WHERE domain_aliases.dom_id = domains.id), " + "(SELECT COUNT(*) FROM web_users WHERE web_users.dom_id = domains.id), " + "(SELECT COUNT(smb_mailLists.name) FROM smb_mailLists WHERE smb_mailLists.name LIKE CONCAT('%@', domains.name)) " + "FROM domains");
        }
    }
}
