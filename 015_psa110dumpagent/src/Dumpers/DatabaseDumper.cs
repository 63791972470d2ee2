/*
 * Changes database dumping in two ways: database user passwords are looked up by account id
 * through the password dumper, and in secure-passwords mode each dumped server admin password is
 * marked cleartext.
 */
namespace psa110dumpagent.Dumpers
{
	using System.Collections.Generic;

	using psadumpagent;
	using psadumpschema;
	using psadumpschema.Types;
	using psa9dumpagent;

	public class DatabaseDumper : psa9dumpagent.Dumpers.DatabaseDumper
	{
		public DatabaseDumper(Psa9DumpAgent dumpAgent)
			: base(dumpAgent)
		{
		}

		protected override Password getDbUserPassword(PSASQLRecordSet rs)
		{
			// The password comes from the row's account_id through the factory's password dumper,
			// not from a password column in rs.
			return DumpAgent.DumpersFactory.PasswordDumper.CreateAccountPassword(rs["account_id"]);
		}

		public override Dictionary<string, DbServer> DumpDbServers()
		{
			Dictionary<string, DbServer> dbServers = base.DumpDbServers();
			if (DumpEnv.IsSecurePasswords) {
				foreach (DbServer dbServer in dbServers.Values) {
					dbServer.dbAdmin.password.type = new PasswordTypeEntity(PasswordType.cleartext);
				}
			}
			return dbServers;
		}
	}
}
