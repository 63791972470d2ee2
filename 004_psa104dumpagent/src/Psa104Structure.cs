/*
 * Lists the vhosts sharing the given subscription's webspace id: every domains row whose
 * webspace_id equals that domain's id. Each is returned as its name or displayName, chosen by
 * ascName.
 */
using System;
using System.Collections.Generic;
using psadumpagent;
using psa9dumpagent;
using psa102dumpagent;


namespace psa104dumpagent
{
	public class Psa104Structure : Psa102Structure
	{
		public Psa104Structure(PsaDumpAgent dumpAgent): base(dumpAgent)
		{
		}

		public override IList<string> GetSubscriptionInternalVhosts(string domainName, bool ascName)
		{
			List<string> vhosts = new List<string>();
			// The id comes from getDomainData and is escaped before being placed unquoted into the
			// query.
			string webspaceId = base.Env.db.escape(getDomainData(domainName).id);
			string query = String.Format("SELECT `name`, `displayName` from `domains` where `webspace_id` = {0}", webspaceId);
			using (PSASQLRecordSet rs = base.Env.db.query(query))
			{
				while (rs.next())
				{
					vhosts.Add(ascName ? rs["name"] : rs["displayName"]);
				}
			}
			return vhosts;
		}
	}
}
