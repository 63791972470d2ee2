/*
 * Replaces the client query with one that left-joins accounts, so a client with no matching
 * account row still loads, with null passwd and passwd_type.
 */
namespace psa110dumpagent
{
	using psadumpschema;
	using psadumpagent;
	using psa_smbschema;
	using psa9dumpagent;

	public class PSAClientObject : psa101dumpagent.PSAClientObject
	{
		public PSAClientObject(Psa9DumpAgent dumpAgent, object owner, Client client, string[] domainNames)
				: base(dumpAgent, owner, client, domainNames)
		{
			m_sqlSelectClientInfo = "SELECT clients.*, accounts.password passwd, accounts.`type` passwd_type "
				+ "FROM clients LEFT OUTER JOIN accounts ON clients.account_id = accounts.id "
				+ "WHERE `login`='{0}'";
		}
	}
}
