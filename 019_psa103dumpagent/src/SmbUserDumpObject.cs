/*
 * Adds file-sharing and assigned-application data to each SMB user dump after the base dump. The
 * first query reads the external id of the user's sharing permission under the file-sharing
 * provider. The second appends the external id of each service instance the user holds a
 * permission for. Unlike the role dump, this runs for conflict dumps too, and query errors are not
 * caught here.
 */
using System;

using psa9dumpagent;
using psadumpschema;

namespace psa103dumpagent
{
	public class SmbUserDumpObject : psa100dumpagent.SmbUserDumpObject
    {	
		public SmbUserDumpObject(Psa9DumpAgent dumpAgent, object owner, User user)
            :base(dumpAgent, owner, user)
        {
		}

		public override void dump()
        {
			base.dump();

            using (var rs = DumpEnv.db.query(String.Format(@"SELECT smb_servicePermissionAccounts.externalId FROM smb_servicePermissionAccounts INNER JOIN smb_servicePermissions ON smb_servicePermissionAccounts.servicePermissionId = smb_servicePermissions.id INNER JOIN smb_serviceProviders ON smb_serviceProviders.id = smb_servicePermissions.serviceProviderId WHERE smb_serviceProviders.classname ='Smb_Service_Provider_FileSharing' AND smb_servicePermissions.permissionCode='sharing' AND smb_servicePermissionAccounts.userId = {0}", DumpEnv.db.escape(_user.id))))
            {
                // Only the first row is read. An empty or null externalId leaves fileSharingId as
                // the base dump set it.
                if (rs.next())
                {
                    if (!String.IsNullOrEmpty(rs["externalId"]))
                    {
                        _user.fileSharingId = rs["externalId"];
                    }
                }
            }
            using (var rs = DumpEnv.db.query(String.Format(@"SELECT smb_serviceInstances.externalId FROM smb_serviceInstances INNER JOIN smb_servicePermissions ON smb_serviceInstances.id = smb_servicePermissions.serviceInstanceId INNER JOIN smb_userServicePermissions ON smb_userServicePermissions.servicePermissionId = smb_servicePermissions.id WHERE smb_userServicePermissions.userId = {0}", DumpEnv.db.escape(_user.id))))
            {
                while (rs.next())
                {
                    // Rows are not deduplicated, so an instance reached through several of the
                    // user's permissions is added once per permission.
                    _user.limitsAndPermissions.assignedApplication.Add(rs["externalId"]);
                }
            }

		}

			
	}
}
