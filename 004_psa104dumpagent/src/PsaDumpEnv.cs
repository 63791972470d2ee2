/*
 * Dump environment that creates this level's agent and structure and estimates backup size. The
 * estimate sums disk_usage columns over the domains chosen by the dump parameters. Columns are
 * picked by the Only flags, and every failure is turned into a warning, so the method returns a
 * partial sum rather than throwing.
 */
using System;
using psadumpschema;
using psadumpagent;
using System.Collections.Generic;
using System.Linq;

namespace psa104dumpagent
{
	public class PsaDumpEnv : psa103dumpagent.PsaDumpEnv
	{
		public PsaDumpEnv(DumpParams _params)
			: base(_params)
		{
		}

		protected override PsaDumpagent getPsaDumpagent(FileNameStructureCreator fsCreator)
		{
			return new PsaDumpAgent(this, fsCreator);
		}

		public override UInt64 CalculateBackupSize()
		{
			// Configuration-only dumps report size 0 without querying.
			if (this.ConfigurationOnly)
			{
				return 0;
			}

			UInt64 result = 0;

			try
			{
				// Column choice follows the Only flags. For example, with OnlyMail set and the
				// others clear, only mailboxes and maillists are summed.
				List<string> diskUsageColumnNames = new List<string>();
				if (!OnlyHosting && !OnlyDatabase)
				{
					diskUsageColumnNames.Add("mailboxes");
					diskUsageColumnNames.Add("maillists");
				}
				if (!OnlyHosting && !OnlyMail)
				{
					diskUsageColumnNames.Add("mysql_dbases");
					diskUsageColumnNames.Add("mssql_dbases");
				}
				if (!OnlyDatabase && !OnlyMail)
				{
					diskUsageColumnNames.Add("httpdocs");
					diskUsageColumnNames.Add("httpsdocs");
					diskUsageColumnNames.Add("subdomains");
					diskUsageColumnNames.Add("web_users");
					diskUsageColumnNames.Add("anonftp");
					diskUsageColumnNames.Add("webapps");
				}

				// The doubled braces keep a {0} placeholder for the domain id. For the mail-only
				// case this gives "SELECT mailboxes, maillists FROM disk_usage WHERE dom_id =
				// {0}".
				string queryTemplate = string.Format("SELECT {0} FROM disk_usage WHERE dom_id = {{0}}", string.Join(", ", diskUsageColumnNames.ToArray()));
				foreach (string domainToCalculate in getDomainsListForBackupSizeCalculatioin())
				{
					try
					{
						using (PSASQLRecordSet rs = db.query(string.Format(queryTemplate, PsaStructure.GetDomainId(domainToCalculate))))
						{
							// A domain with no disk_usage row adds nothing.
							if (!rs.next())
							{
								continue;
							}
							foreach (string columnName in diskUsageColumnNames)
							{
								try
								{
									// Each column is parsed on its own, so one unparsable value
									// skips only that column. Convert.ToUInt64 treats a null
									// string as 0.
									result += Convert.ToUInt64(rs[columnName]);
								}
								catch (Exception e)
								{
									addWarning(string.Format("Unable to parse content of psa.disk_usage.{0} for domain {1}", columnName, domainToCalculate), e.ToString());
								}
							}
						}
					}
					catch (Exception e)
					{
						// A failure for one domain, such as an id lookup or query error, warns and
						// moves on to the next domain.
						addWarning(string.Format("Unable to get disk usage data for domain {0}", domainToCalculate), e.ToString());
					}
				}
			}
			catch (Exception e)
			{
				addWarning(string.Format("Unable to get disk usage data"), e.ToString());
			}

			return result;
		}

		private List<string> getDomainsListForBackupSizeCalculatioin()
		{
			List<string> domainsToBackup = new List<string>();

			// Full or admin dumps take every domain without deduplication; the else branch
			// collects from resellers, clients and explicit domains.
			if (Params.DumpAll || Params.m_dumpAdminInfo)
			{
				domainsToBackup.AddRange(PsaStructure.GetAllDomains());
			}
			else
			{
				if (Params.Resellers != null)
				{
					List<string> resellers = new List<string>(Params.Resellers);
					// Resellers and their clients pass through the same filters as the explicit
					// lists before their domains are added.
					this.FilterReselers(resellers);
					foreach (string resellerLogin in resellers)
					{
						domainsToBackup.AddRange(PsaStructure.GetDomains(resellerLogin));
						List<string> clients = new List<string>(PsaStructure.GetClients(resellerLogin));
						this.FilterClients(clients);
						foreach (string clientLogin in clients)
						{
							domainsToBackup.AddRange(PsaStructure.GetDomains(clientLogin));
						}
					}
				}
				if (Params.Clients != null)
				{
					List<string> clients = new List<string>(Params.Clients);
					this.FilterClients(clients);
					foreach (string clientLogin in clients)
					{
						domainsToBackup.AddRange(PsaStructure.GetDomains(clientLogin));
					}
				}
				if (Params.Domains != null)
				{
					domainsToBackup.AddRange(Params.Domains);
				}
				// Removes duplicates while keeping first-seen order, so a domain reached by
				// several routes is counted once.
				List<string> uniqueDomains = new List<string>();
				foreach (string domain in domainsToBackup)
				{
					if (!uniqueDomains.Contains(domain))
					{
						uniqueDomains.Add(domain);
					}
				}
				domainsToBackup = uniqueDomains;

			}

			return domainsToBackup;
		}

		protected override PsaStructure getPsaStructure()
		{
			// The structure gets a freshly created agent from getPsaDumpagent and must be
			// initialised before use.
			Psa104Structure psaStruct = new Psa104Structure((PsaDumpAgent)getPsaDumpagent(this.getFileStructureCreator()));
			psaStruct.Init();
			return psaStruct;
		}
	}
}
