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
            // ID. Because four LEFT JOINs multiply rows, each COUNT is a product of the other
            // joins and not a separate total.
            return ("SELECT domains.name, COUNT(mail.dom_id), COUNT(domain_aliases.dom_id), COUNT(web_users.dom_id), COUNT(smb_mailLists.name) " + "FROM ((((domains " + "LEFT JOIN mail ON domains.id = mail.dom_id) " + "LEFT JOIN domain_aliases ON domains.id = domain_aliases.dom_id) " + "LEFT JOIN web_users ON domains.id = web_users.dom_id) " + "LEFT JOIN smb_mailLists ON smb_mailLists.name LIKE CONCAT('%@', domains.name)) " + "GROUP BY domains.name");
        }
    }
}
