// Stand-in for the panel's dump engine (psa101dumpagent.Dumpers and .Checkers): the dumpers of
// version 10.1, which adds the application vault.
using psadumpschema;
using psa9dumpagent;

namespace psa101dumpagent.Dumpers
{
    public class DumpersFactory : psa9dumpagent.Dumpers.DumpersFactory
    {
        public DumpersFactory(Psa9DumpAgent dumpAgent)
            : base(dumpAgent)
        {
        }

        public ApplicationVault DumpApplicationVault(Server server, Admin admin)
        {
            return createApsPackagesDumper(server, admin).dumpApplicationVault();
        }

        protected virtual psa100dumpagent.Dumpers.ApsPackagesDumper createApsPackagesDumper(Server server, Admin admin)
        {
            return new psa100dumpagent.Dumpers.ApsPackagesDumper(m_dumpAgent, server, admin);
        }

        protected override psa9dumpagent.Dumpers.TemplateDumper createTemplateDumper()
        {
            return new TemplateDumper(m_dumpAgent);
        }
    }

    public class TemplateDumper : psa9dumpagent.Dumpers.TemplateDumper
    {
        public TemplateDumper(Psa9DumpAgent dumpAgent)
            : base(dumpAgent)
        {
        }
    }
}

namespace psa101dumpagent.Checkers
{
    public class TemplateChecker : psa100dumpagent.Checkers.TemplateChecker
    {
    }
}
