/*
 * Environment subclass that creates a Psa103DumpAgent, passing itself and the file-name structure
 * creator, when the base asks for an agent.
 */
using psadumpagent;

using psadumpschema;

namespace psa103dumpagent
{
    public class PsaDumpEnv : psa102dump.PsaDumpEnv
    {
        public PsaDumpEnv(DumpParams _params)
            : base(_params)
        {
        }

        protected override PsaDumpagent getPsaDumpagent(FileNameStructureCreator fsCreator)
        {
            return new Psa103DumpAgent(this, fsCreator);
        }
    }
}
