/*
 * Tailors the shared agent info for this migrator: it names PSAMySQLDatabase as the database
 * accessor and supplies the query listing system users. Both the constructor and the accessor
 * lookup call psa.getInstance() first and discard its result. The query joins each domain to four
 * per-kind user tables and tags every row with a literal kind label.
 */
using System;
using ForeignMigratorCore;
using psaobsolete;
using CyteVoMigratorCore;

namespace CyteVo86
{
    /// <summary>
    /// Sealed subclass; only the accessor type and the system-user query are overridden here.
    /// </summary>
    public sealed class AgentQuickInfo : CyteVoMigratorCore.AgentQuickInfo
    {
        public AgentQuickInfo()
        {
            psaobsolete.psa.getInstance();
        }

        protected override Type getDatabaseAccessorType()
        {
            psaobsolete.psa.getInstance();
            return typeof(PSAMySQLDatabase);
        }

        protected override string getSqlSelectForSystemUsers()
        {
            // Each branch joins domains to one user table on dom_id and then to sys_users on
            // sys_user_id, so only domains with a matching user row appear; UNION also drops
            // identical rows, giving one (kind, domain, login) triple per distinct combination.
            return
                "SELECT 'sysuser', d.name, s.login "+
                "FROM (domains AS d INNER JOIN hosting AS h ON d.id = h.dom_id) INNER JOIN sys_users AS s ON h.sys_user_id = s.id "+
                "UNION "+
                "SELECT 'webuser', d.name, s.login "+
                "FROM (domains AS d INNER JOIN web_users AS h ON d.id = h.dom_id) INNER JOIN sys_users AS s ON h.sys_user_id = s.id "+
                "UNION "+
                "SELECT 'ftpuser', d.name, s.login "+
                "FROM (domains AS d INNER JOIN ftp_users AS h ON d.id = h.dom_id) INNER JOIN sys_users AS s ON h.sys_user_id = s.id "+
                "UNION "+
                "SELECT 'fpseuser', d.name, s.login "+
                "FROM (domains AS d INNER JOIN fpse_users AS h ON d.id = h.dom_id) INNER JOIN sys_users AS s ON h.sys_user_id = s.id ";
        }
   }
}
