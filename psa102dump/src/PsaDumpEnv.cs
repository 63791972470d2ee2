/*
 * Plugs the 10.2 dump agent and structure into the 10.0 dump environment by overriding its two
 * factory methods. The structure is built over a fresh agent from getPsaDumpagent, so the cast
 * always holds, and the structure is initialized before it is returned.
 */
using psadumpagent;
using psadumpschema;
using psa102dumpagent;

namespace psa102dump
{
    /// <summary>
    /// Dump environment that creates the 10.2 agent, and the 10.2 structure over it.
    /// </summary>
    public class PsaDumpEnv : psa100dump.PsaDumpEnv
    {
        public PsaDumpEnv(DumpParams _params)
            : base(_params)
        {
        }

        protected override PsaDumpagent getPsaDumpagent(FileNameStructureCreator fsCreator)
        {
            return new Psa102DumpAgent(this, fsCreator);
        }

        protected override PsaStructure getPsaStructure()
        {
            Psa102Structure structure = new Psa102Structure((Psa102DumpAgent)getPsaDumpagent(getFileStructureCreator()));
            structure.Init();
            return structure;
        }
    }
}
