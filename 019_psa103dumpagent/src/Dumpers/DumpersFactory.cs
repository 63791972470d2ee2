/*
 * Factory override that swaps in this package's ApsPackagesDumper, so the APS packages dump gains
 * the global-settings handling. The rest of the base factory's behavior is inherited.
 */
using psa9dumpagent;
using psadumpschema;

using psa101dumpagent.Dumpers;

namespace psa103dumpagent.Dumpers
{
    public class DumpersFactory : psa101dumpagent.Dumpers.DumpersFactory
    {
        public DumpersFactory(Psa9DumpAgent dumpAgent)
            :base(dumpAgent)
        {
        }

        protected override psa100dumpagent.Dumpers.ApsPackagesDumper createApsPackagesDumper(Server server, Admin admin)
        {
            return new ApsPackagesDumper(m_dumpAgent, server, admin);
        }
    }
}
