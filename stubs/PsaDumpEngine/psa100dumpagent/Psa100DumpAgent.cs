// Stand-in for the panel's dump engine (psa100dumpagent): the agent of version 10.0, which adds
// sites in a subscription's webspace and the users and roles of its accounts.
using psadumpagent;
using psadumpschema;
using psa9dumpagent;

namespace psa100dumpagent
{
    public class Psa100DumpAgent : Psa9DumpAgent
    {
        public Psa100DumpAgent(DumpEnv dumpEnv, FileNameStructureCreator fsCreator)
            : base(dumpEnv, fsCreator)
        {
        }

        public override string getDumpVersion()
        {
            return "10.0";
        }

        public virtual SiteDumpObject CreateSiteDumpObject(Psa9DumpAgent dumpAgent, object owner, Site site, Domain webspace, SiteAppDumpObject webspaceSiteApps)
        {
            return new SiteDumpObject(dumpAgent, owner, site, webspace, webspaceSiteApps);
        }

        public virtual SmbUserDumpObject createSmbUserDumpObject(IUsersOwner usersOwner, User user)
        {
            return new SmbUserDumpObject(this, usersOwner, user);
        }

        public virtual SmbRoleDumpObject createSmbRoleDumpObject(IRolesOwner rolesOwner, Role role)
        {
            return new SmbRoleDumpObject(this, rolesOwner, role);
        }
    }
}
