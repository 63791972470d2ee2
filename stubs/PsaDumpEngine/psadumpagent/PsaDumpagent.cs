// Stand-in for the panel's dump engine (psadumpagent): the root of the dump agents.
using psadumpschema;

namespace psadumpagent
{
    public abstract class PsaDumpagent
    {
        private readonly DumpEnv m_dumpEnv;
        private readonly FileNameStructureCreator m_fsCreator;

        protected PsaDumpagent(DumpEnv dumpEnv, FileNameStructureCreator fsCreator)
        {
            m_dumpEnv = dumpEnv;
            m_fsCreator = fsCreator;
        }

        public DumpEnv DumpEnv
        {
            get { return m_dumpEnv; }
        }

        public FileNameStructureCreator FsCreator
        {
            get { return m_fsCreator; }
        }

        /// <summary>The dump format this agent writes.</summary>
        public abstract string getDumpVersion();

        /// <summary>Dumps the server and the selected accounts.</summary>
        public abstract MigrationDump dump();
    }
}
