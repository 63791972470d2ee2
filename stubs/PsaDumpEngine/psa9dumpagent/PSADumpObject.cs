// Stand-in for the panel's dump engine (psa9dumpagent): the base of the objects that fill one part
// of the dump.
using System.Collections.Generic;
using psadumpagent;
using psadumpschema.Types;
using psa9dumpagent.Helpers;

namespace psa9dumpagent
{
    public abstract class PSADumpObject
    {
        private static Dictionary<string, string> s_serverParams;

        private readonly Psa9DumpAgent m_dumpAgent;
        private readonly object m_owner;

        protected PSADumpObject(Psa9DumpAgent dumpAgent, object owner)
        {
            m_dumpAgent = dumpAgent;
            m_owner = owner;
        }

        public Psa9DumpAgent DumpAgent
        {
            get { return m_dumpAgent; }
        }

        public DumpEnv DumpEnv
        {
            get { return m_dumpAgent.DumpEnv; }
        }

        public PSASQLDatabase Db
        {
            get { return DumpEnv.db; }
        }

        public PsaStructure PsaStructure
        {
            get { return DumpEnv.PsaStructure; }
        }

        /// <summary>The dump object this one is dumped into.</summary>
        public object Owner
        {
            get { return m_owner; }
        }

        public abstract void dump();

        /// <summary>
        /// The panel's settings (the misc table), read once in a process until ResetCache.
        /// </summary>
        protected Dictionary<string, string> serverParams
        {
            get
            {
                if (s_serverParams == null)
                {
                    s_serverParams = DumpHelpers.ReadNameValues(Db, "SELECT param, val FROM misc");
                }
                return s_serverParams;
            }
        }

        public static void ResetCache()
        {
            s_serverParams = null;
        }

        protected void addDirectoryToContent(object contentHolder, CidType type, string directory, object owner, string prefix)
        {
            DumpAgent.ContentBuilder.AddDirectoryToContent(contentHolder, type, directory, owner, prefix);
        }

        protected void addFileToContent(object contentHolder, CidType type, string file, object owner, string prefix)
        {
            DumpAgent.ContentBuilder.AddFileToContent(contentHolder, type, file, owner, prefix);
        }
    }
}
