/*
 * Environment that builds the 11.0 dump agent, supplies a repair hint for a site missing in IIS,
 * and reads secure-passwords mode from the misc table.
 */
namespace psa110dumpagent
{
	using System;

	using psadumpagent;
	using psadumpschema;
	using psa9dumpagent;
	using psa9dumpagent.Dumpers;
	using psa103dumpagent;

	public class PsaDumpEnv : psa104dumpagent.PsaDumpEnv
	{
		public PsaDumpEnv(DumpParams _params)
			: base(_params)
		{
		}

		public override string getReconfigureWebSiteMessage(string webSiteName)
		{
			return string.Format("The site may be absent in IIS. Try to repair the site by command 'repair --reconfigure-web-site -web-site-name {0}' and repeat the operation.", webSiteName);
		}

		protected override PsaDumpagent getPsaDumpagent(psadumpschema.FileNameStructureCreator fsCreator)
		{
			return new PsaDumpAgent(this, fsCreator);
		}

		protected override bool getSecurePasswordsMode()
		{
			using (PSASQLRecordSet recordSet = db.query("SELECT `val` FROM misc WHERE `param` = 'secure_passwords'")) {
				// The mode is true only when a secure_passwords row exists and its val equals
				// "true" ignoring case; a missing row, "false" or "1" all give false.
				return recordSet.next() && 
					(string.Compare(recordSet[0], "true", StringComparison.OrdinalIgnoreCase) == 0);
			}
		}
	}
}
