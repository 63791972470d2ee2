/*
 * Overrides the DumpEnv hook so each call returns a new, initialized Psa9Structure bound to this
 * environment.
 */
using psadumpagent;
using psa9dumpagent;

namespace psadump
{
	public class PsaDumpEnv : DumpEnv
	{
		public PsaDumpEnv(DumpParams _params) : base(_params) {}

		protected override PsaStructure getPsaStructure() 
		{
			Psa9Structure structure  = new Psa9Structure(this);
			// Init runs before returning, so callers receive an already initialized structure.
			structure.Init();
			return (structure);
		}
	}
}
