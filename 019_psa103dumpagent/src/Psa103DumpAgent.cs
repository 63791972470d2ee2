/*
 * Dump agent that reports format version 10.3. It overrides the base factory methods so the
 * inherited dump flow creates this package's domain, server, SMB user and SMB role objects and its
 * dumpers factory. Each override only constructs the object and passes this agent in as the shared
 * context.
 */
using psadumpagent;

using psa100dumpagent;
using psa102dumpagent;
using psa9dumpagent;

using psadumpschema;

namespace psa103dumpagent
{
    public class Psa103DumpAgent : Psa102DumpAgent
    {
        public Psa103DumpAgent(DumpEnv dumpEnv, FileNameStructureCreator fsCreator)
            : base(dumpEnv, fsCreator)
        {
        }

        public override string getDumpVersion()
        {
            return "10.3";
        }

        protected override psa9dumpagent.PSADomainObject getPSADomainObject(object owner, Domain domain)
        {
            return new DomainDumpObject(this, owner, domain);
        }

        protected override psa9dumpagent.ServerDumpObject getServerDumpObject(Admin admin, Server server)
        {
            return new ServerDumpObject(this, admin, server);
        }

        public override psa100dumpagent.SmbUserDumpObject createSmbUserDumpObject(IUsersOwner usersOwner, User user)
        {
            return new SmbUserDumpObject(this, usersOwner, user);
        }

        protected override psa9dumpagent.Dumpers.DumpersFactory getDumpersFactory()
        {
            // A new factory is created on each call; it keeps this agent to hand to the dumpers it
            // builds.
            return new psa103dumpagent.Dumpers.DumpersFactory(this);
        }

        public override psa100dumpagent.SmbRoleDumpObject createSmbRoleDumpObject(IRolesOwner rolesOwner, Role role)
        {
            return new SmbRoleDumpObject(this, rolesOwner, role);
        }
    }
}
