// Stand-in for the panel's dump engine (psa100dumpagent): sites, installed applications, users and
// roles of version 10.0, and the properties of subscriptions.
using System;
using System.Collections.Generic;
using psadumpagent;
using psadumpschema;
using psadumpschema.Types;
using psa9dumpagent;
using psa9dumpagent.Helpers;

namespace psa100dumpagent
{
    /// <summary>
    /// A site in a subscription's webspace; its installed applications are the webspace's.
    /// </summary>
    public class SiteDumpObject : PSADomainObject
    {
        private readonly SiteAppDumpObject m_webspaceSiteApps;

        public SiteDumpObject(Psa9DumpAgent dumpAgent, object owner, Site site, Domain webspace, SiteAppDumpObject webspaceSiteApps)
            : base(dumpAgent, owner, site, webspace)
        {
            m_webspaceSiteApps = webspaceSiteApps;
        }

        protected override psa9dumpagent.SiteAppDumpObject getDomainSiteApp()
        {
            return m_webspaceSiteApps;
        }
    }

    public class SiteAppDumpObject : psa9dumpagent.SiteAppDumpObject
    {
        public SiteAppDumpObject(Psa9DumpAgent dumpAgent, Site domain)
            : base(dumpAgent, domain)
        {
        }
    }

    public class SmbUserDumpObject : PSADumpObject
    {
        protected readonly User _user;

        public SmbUserDumpObject(Psa9DumpAgent dumpAgent, object owner, User user)
            : base(dumpAgent, owner)
        {
            _user = user;
        }

        /// <summary>
        /// The user's row by login, with its role and password; throws for a login no user has. A
        /// symmetrically encrypted password is stored in base64.
        /// </summary>
        public override void dump()
        {
            using (PSASQLRecordSet rs = Db.query(string.Format(
                "SELECT smb_users.*, smb_roles.name role_name FROM smb_users LEFT JOIN smb_roles ON smb_users.roleId = smb_roles.id WHERE smb_users.login = '{0}'",
                Db.escape(_user.name))))
            {
                if (!rs.next())
                {
                    throw new ApplicationException(string.Format("User {0} is not found", _user.name));
                }
                _user.id = rs["id"];
                _user.role = rs["role_name"];
                Password password = new Password(rs["password"]);
                password.type = new PasswordTypeEntity(rs.getEnum<PasswordType>("passwordType"));
                if (password.type.Value == PasswordType.sym)
                {
                    password.encoding = "base64";
                }
                _user.properties = new UserProperties();
                _user.properties.password = password;
                _user.limitsAndPermissions = new UserLimitsAndPermissions();
            }
        }
    }

    public class SmbRoleDumpObject : PSADumpObject
    {
        protected readonly Role _role;

        public SmbRoleDumpObject(Psa9DumpAgent dumpAgent, IRolesOwner owner, Role role)
            : base(dumpAgent, owner)
        {
            _role = role;
        }

        public override void dump()
        {
            _role.limitsAndPermissions = new RoleLimitsAndPermissions();
        }
    }

    /// <summary>
    /// The properties of the subscription of an object (a domain, by its id).
    /// </summary>
    public class SubscriptionProperties
    {
        private readonly Psa9DumpAgent m_dumpAgent;

        public SubscriptionProperties(Psa9DumpAgent dumpAgent)
        {
            m_dumpAgent = dumpAgent;
        }

        public IDictionary<string, string> ByObjectId(string objectId, string objectType)
        {
            PSASQLDatabase db = m_dumpAgent.DumpEnv.db;
            return DumpHelpers.ReadNameValues(db, string.Format(
                "SELECT sp.name, sp.value FROM SubscriptionProperties sp, Subscriptions s "
                + "WHERE sp.subscription_id = s.id AND s.object_id = {0} AND s.object_type = '{1}'",
                db.escape(objectId), db.escape(objectType)));
        }
    }
}
