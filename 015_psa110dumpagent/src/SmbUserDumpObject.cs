namespace psa110dumpagent 
{
	using psadumpschema;
	using psadumpschema.Types;
	using psa9dumpagent;

	public class SmbUserDumpObject : psa104dumpagent.SmbUserDumpObject
	{
		public SmbUserDumpObject(Psa9DumpAgent dumpAgent, object owner, User user)
				: base(dumpAgent, owner, user)
		{
		}

		public override void dump()
		{
			base.dump();
			//We have already dump the real password from db. So if secure mode is enabled
			//then don't mark password as encrypted 
			if (DumpAgent.DumpEnv.IsSecurePasswords) {
				// Encoding is cleared so the value is not treated as encoded text.
				_user.properties.password.encoding = null;
				_user.properties.password.type = new PasswordTypeEntity(PasswordType.cleartext);
			}
		}
	}
}
