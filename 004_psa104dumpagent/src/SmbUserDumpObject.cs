/*
 * SMB user dump object that, after the base dump, sets the user's subscriptionName from the
 * subscription domain's display name. The query uses a left outer join on subscriptionDomainId.
 */
using System;
using psa9dumpagent;
using psa100dumpagent;
using psa103dumpagent;
using psadumpschema;
using psadumpagent;

namespace psa104dumpagent
{
    public class SmbUserDumpObject : psa103dumpagent.SmbUserDumpObject
    {
        public SmbUserDumpObject(Psa9DumpAgent dumpAgent, Object owner, psadumpschema.User user)
            : base(dumpAgent, owner, user) { }


        public override void dump()
        {
            base.dump();

            string query = String.Format("SELECT domains.displayName, smb_users.subscriptionDomainId FROM smb_users LEFT OUTER JOIN domains ON smb_users.subscriptionDomainId = domains.id WHERE smb_users.id = {0}", this._user.id);
            using (PSASQLRecordSet rs = this.DumpEnv.db.query(query))
            {
                if (rs.next())
                {
                    // A display name means the subscription domain still exists, so its display
                    // name becomes the user's subscription name.
                    if (!string.IsNullOrEmpty(rs["displayName"]))
                    {
                        this._user.subscriptionName = rs["displayName"];
                    }
                    else if (rs["subscriptionDomainId"] != "0")
                    {
                        // A non-zero id with no matching domain is marked "removed"; id "0" leaves
                        // subscriptionName unset.
                        this._user.subscriptionName = "removed";
                    }
                }
            }
        }
    }
}
