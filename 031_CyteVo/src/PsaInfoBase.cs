/*
 * Abstract base whose subclasses supply a summary string, an XML string, and a dump built from
 * selected accounts.
 */
namespace CyteVo
{
	public abstract class PsaInfoBase
	{
		public abstract string getQuickInfo ();
		public abstract string getIpAddressXml (string selectedAccounts);	

		public abstract ForeignMigratorCore.DumpDescription Dump(ForeignMigratorCore.DumpDescription dumpDesc, string selectedAccounts);
	}
}
