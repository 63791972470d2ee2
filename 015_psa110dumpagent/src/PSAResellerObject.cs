/*
 * Uses the same client query as PSAClientObject: clients left-joined with accounts, exposing the
 * password as passwd and its type as passwd_type, with {0} standing for the login.
 */
namespace psa110dumpagent
{
	using psadumpagent;
	using psa_smbschema;
	using psadumpschema;
	using psa9dumpagent;

	public class PSAResellerObject : psa101dumpagent.PSAResellerObject
	{
		public PSAResellerObject(Psa9DumpAgent dumpAgent, object owner, Reseller reseller,
				string[] clientNames, string[] domainNames)
			: base(dumpAgent, owner, reseller, clientNames, domainNames)
		{
			m_sqlSelectClientInfo = "SELECT clients.*, accounts.password passwd, accounts.`type` passwd_type "
					+ "FROM clients LEFT OUTER JOIN accounts ON clients.account_id = accounts.id "
					+ "WHERE `login`='{0}'";
		}
	}
}
