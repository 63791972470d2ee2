/*
 * Dumpers factory whose only change is to build this namespace's TemplateDumper, so templates get
 * PHP settings.
 */
using psa101dumpagent.Dumpers;

namespace psa104dumpagent.Dumpers
{
  public class DumpersFactory : psa103dumpagent.Dumpers.DumpersFactory
  {
    public DumpersFactory(psa9dumpagent.Psa9DumpAgent dumpAgent)
      : base(dumpAgent) { }

	protected override psa9dumpagent.Dumpers.TemplateDumper createTemplateDumper()
	{
		return new psa104dumpagent.Dumpers.TemplateDumper(m_dumpAgent);
	}
  }
}
