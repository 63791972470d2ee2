/*
 * Supplies the version-specific dump agent, Psa100Structure and file-name creator through factory
 * overrides. It also resolves a site's directories by looking them up in that structure.
 * SelectDomains turns the requested names into the list of domains to back up. Names that are not
 * found, and names that belong to a subscription, are reported as informational messages.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;
using psadumpagent;
using psadumpschema;
using psa100dumpagent;
using psa9dumpagent;
using Path = System.IO.Path;

namespace psa100dump
{
	public class PsaDumpEnv : psadump.PsaDumpEnv
	{
		public PsaDumpEnv(DumpParams _params)
			: base(_params)
		{
		}

		public Psa100Structure PsaStructure
		{
			// The cast succeeds only while the base property returns the object built by
			// getPsaStructure below.
			get { return (Psa100Structure)base.PsaStructure; }
		}

		protected override PsaDumpagent getPsaDumpagent(psadumpschema.FileNameStructureCreator fsCreator)
		{
			return new Psa100DumpAgent(this, fsCreator);
		}

		protected override PsaStructure getPsaStructure()
		{
			Psa100Structure structure = new Psa100Structure(this);
			// Init runs before the structure is returned, so callers always receive it already
			// initialized.
			structure.Init();
			return structure;
		}

		protected override psadumpschema.FileNameStructureCreator getFileStructureCreator()
		{
			return new psa100dump.FileNameStructureCreator(Params.m_backupProfileName, Params.m_backupProfileId);
		}

		public override string GetDomainWwwRootDir(string domainName)
		{
			return this.PsaStructure.GetSiteWwwRoot(domainName);
		}

		public override string getSubDomainWwwRootDir(string domainName, string subDomainName)
		{
			// A subdomain is looked up as a site by its full name, e.g. "blog" and "example.com"
			// give "blog.example.com".
			return PsaStructure.GetSiteWwwRoot(subDomainName + '.' + domainName);
		}

		public override string GetDomainCgiBinDir(string domainName)
		{
			string webspace = this.PsaStructure.GetSiteWebspace(domainName);
			// When no webspace is found (null), the domain name itself is used to build the
			// cgi-bin path.
			return base.GetDomainCgiBinDir(webspace == null ? domainName : webspace);
		}

		public override string GetSiteAppDistrDirectory(string PackageName)
		{
			// For example, root "C:\p" and package "wp" give "C:\p\var\apspackages\wp".
			return Path.Combine(Path.Combine(CommonEnv.RootDir, @"var\apspackages"), PackageName);
		}

		public override void SelectDomains(string[] domains)
		{
			// The list is cleared first, so repeated calls replace the selection rather than add
			// to it.
			m_params.Domains.Clear();
			// A null or empty request selects every domain the structure reports.
			if (domains == null || domains.Length == 0)
			{
				m_params.Domains.AddRange(this.PsaStructure.GetAllDomains());
			}
			else
			{
				List<string> allDomains = new List<string>();
				allDomains.AddRange(this.PsaStructure.GetAllDomains());
				List<string> badDomains = new List<string>();
				Dictionary<string, string> addDomains = new Dictionary<string, string>();
				foreach (String domainName in domains)
				{
					try
					{
						// A name with an id that is not in the full list is recorded with its
						// webspace as an additional domain instead of being selected.
						if (this.PsaStructure.GetDomainId(domainName) != null)
						{
							if (!allDomains.Contains(domainName))
							{
								addDomains[domainName] = this.PsaStructure.GetSiteWebspace(domainName);
							}
							else
							{
								m_params.Domains.Add(domainName);
							}
						}
						else
						{
							badDomains.Add(domainName);
						}
					}
					catch (Exception e)
					{
						// A failed lookup is treated as a missing domain rather than stopping the
						// selection.
						ignoreException(e);
						badDomains.Add(domainName);
					}
				}

				// Missing names are reported together after the loop, so every requested name is
				// checked first.
				if (badDomains.Count > 0)
				{
					onError(new InformationalException("The following domains were not found on the host: " + String.Join(",", badDomains.ToArray())));
				}

				if (addDomains.Count > 0)
				{
					StringBuilder builder = new StringBuilder();
					// Because addDomains is a dictionary, a name repeated in the request appears
					// only once in this message.
					builder.AppendFormat("The following domains are additional domains: {0}.", String.Join(", ", new List<String>(addDomains.Keys).ToArray()));
					builder.AppendLine();
					builder.AppendLine("Backups of specified domains will be included in backups of their subscriptions.");
					foreach (String domain in addDomains.Keys)
					{
						builder.AppendFormat("Domain {0} will be backed up with subscription {1}.", domain, addDomains[domain]);
						builder.AppendLine();
					}
					onError(new InformationalException(builder.ToString()));
				}
			}
		}
	}
}
