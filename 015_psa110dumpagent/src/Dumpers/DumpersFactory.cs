/*
 * Factory hooks that swap in this namespace's PasswordDumper and DatabaseDumper, so database
 * users' passwords come from the accounts cache.
 */
namespace psa110dumpagent.Dumpers 
{
	using psadumpagent;
	using psa9dumpagent;
	using psa9dumpagent.Dumpers;

	public class DumpersFactory : psa104dumpagent.Dumpers.DumpersFactory
	{
		public DumpersFactory(Psa9DumpAgent dumpAgent) 
				: base(dumpAgent)
		{
		}

		protected override psa9dumpagent.Dumpers.PasswordDumper createPasswordDumper()
		{
			return new psa110dumpagent.Dumpers.PasswordDumper(m_dumpAgent);
		}

		protected override psa9dumpagent.Dumpers.DatabaseDumper createDatabaseDumper()
		{
			return new psa110dumpagent.Dumpers.DatabaseDumper(m_dumpAgent);
		}
	}
}
