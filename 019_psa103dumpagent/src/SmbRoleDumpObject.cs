/*
 * Adds service permissions to each SMB role dump, except in conflict-only dumps. After the base
 * role dump, one query joins service providers, instances and permissions to the role's permission
 * links. Each result row becomes a RoleServicePermission, and the resulting list replaces the
 * role's servicePermission collection. A failure in the query or the mapping is logged as a
 * warning and ignored, leaving the role's permissions as the base dump produced them.
 */
using System;
using System.Collections.Generic;
using psadumpagent;
using psa9dumpagent;
using psadumpschema;
using psadumpschema.Types;

namespace psa103dumpagent
{

    public class SmbRoleDumpObject : psa100dumpagent.SmbRoleDumpObject
    {
        public SmbRoleDumpObject(Psa9DumpAgent dumpAgent, IRolesOwner owner, Role role)
            : base(dumpAgent, owner, role)
        {
        }

        public override void dump()
        {
            base.dump();

            if (!DumpEnv.Params.ForConflicts)
            {
                List<RoleServicePermission> servicePermissions = new List<RoleServicePermission>();

                try
                {
                    // The role id is escaped and placed inside quotes in the SQL string.
                    using (var rs = DumpEnv.db.query(String.Format("SELECT smb_serviceProviders.classname, smb_serviceInstances.description, smb_serviceInstances.externalId, smb_servicePermissions.serviceInstanceId, smb_servicePermissions.permissionCode, smb_servicePermissions.class FROM smb_serviceProviders INNER JOIN smb_serviceInstances ON smb_serviceInstances.serviceProviderId = smb_serviceProviders.id INNER JOIN smb_servicePermissions ON smb_servicePermissions.serviceInstanceId = smb_serviceInstances.id AND smb_servicePermissions.serviceProviderId = smb_serviceProviders.id INNER JOIN smb_roleServicePermissions ON smb_roleServicePermissions.servicePermissionId = smb_servicePermissions.id WHERE smb_roleServicePermissions.roleId = '{0}'", DumpEnv.db.escape(_role.id))))
                    {
                        // Columns are passed by index in the order classname (0), permissionCode
                        // (4), class (5), externalId (2), description (1), followed by the permit
                        // flag.
                        while (rs.next())
                        {
                            // backup action "permit"
                            servicePermissions.Add(new RoleServicePermission(rs[0], rs[4], rs[5], rs[2], rs[1], (CBoolean)true));
                        }

                        // Assigned even when no rows matched, which gives the role an empty list.
                        _role.limitsAndPermissions.servicePermission = servicePermissions;
                    }
                }
                catch (Exception e)
                {
                    DumpEnv.addWarning("Unable to backup service permissions for role " + _role.name);
                    DumpEnv.ignoreException(e);
                }
            }
        }
    }
}
