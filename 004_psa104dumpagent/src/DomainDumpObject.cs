/*
 * Extends the inherited domain dump with subscription PHP settings, webdeploy scripting data and
 * restricted SMB roles and users. doDomainDump loads the subscription's property map before the
 * inherited dump, and dumpDomainExtra later reads it. dumpPhosting reads PHP settings from
 * domainParams instead. In migration mode, roles are dumped before users. Each role and user is
 * appended to the domain's parent schema object, and subdomain content is never dumped here or in
 * any subclass.
 */
using System;
using System.Collections.Generic;
using psa9dumpagent;
using psa100dumpagent;
using psa101dumpagent;
using psadumpschema;
using psadumpagent;
using psa104dumpagent.Dumpers;

namespace psa104dumpagent
{
	public class DomainDumpObject : psa103dumpagent.DomainDumpObject
	{
		/// <summary>
		/// Properties keyed by name for this domain's object id. doDomainDump sets this before
		/// calling the base dump so that dumpDomainExtra, reached from that dump, can read it.
		/// </summary>
		protected IDictionary<string, string> m_subscriptionProperties;

		public DomainDumpObject(Psa9DumpAgent dumpAgent, Object owner, Domain domain)
			: base(dumpAgent, owner, domain)
		{
		}

		public DomainDumpObject(Psa9DumpAgent dumpAgent, Object owner, Site site, Domain webspace)
			: base(dumpAgent, owner, site, webspace)
		{
		}

		/// <summary>
		/// Hides the base property with a cast, so an agent that is not a PsaDumpAgent throws
		/// InvalidCastException on first access.
		/// </summary>
		public new PsaDumpAgent DumpAgent
		{
			get
			{
				return (PsaDumpAgent)base.DumpAgent;
			}
		}

		protected override void doDomainDump()
		{
			// Must run before base.doDomainDump, because dumpDomainExtra inside that call looks up
			// the PHP settings id in this map.
			this.m_subscriptionProperties = new SubscriptionProperties(DumpAgent).ByObjectId(this.Domain.id, "domain");
			base.doDomainDump();
		}

		protected override Scripting dumpScriptingFromRS(PSASQLRecordSet rs, bool webuser, bool sbdOnSubFolder)
		{
			Scripting scr = base.dumpScriptingFromRS(rs, webuser, sbdOnSubFolder);
			// Only non-web-user records carry the webdeploy column into Scripting; web-user
			// scripting keeps what the base produced.
			if (!webuser)
			{
				scr.webdeploy = rs.getItemByName("webdeploy");
			}
			return scr;
		}

		protected override void dumpSmbUsersAndRoles()
		{
			// Outside migration mode nothing is dumped. One try covers both calls, so a failure
			// while dumping roles also skips users, and the error goes to onError without stopping
			// the domain dump.
			if (DumpEnv.Params.MigrationMode)
			{
				try
				{
					this.dumpRestrictedRoles();
					this.dumpRestrictedUsers();
				}
				catch (Exception e)
				{
					DumpEnv.onError("Cannot backup restricted users and roles", e);
				}
			}
		}

		protected override void dumpDomainExtra()
		{
			base.dumpDomainExtra();
			// Applies only to a subscription itself, where no webspace is set. Sites under a
			// webspace get PHP settings through dumpPhosting from domainParams instead.
			if (this.m_webspace == null && this.m_subscriptionProperties.ContainsKey(PhpSettingsDumper.PHP_SETTING_ID))
			{
				PhpSettingsDumper phpSettingsDumper = new PhpSettingsDumper(DumpAgent);
				((Domain)this.Domain).phpSettings = phpSettingsDumper.DumpSettings(this.m_subscriptionProperties[PhpSettingsDumper.PHP_SETTING_ID]);
			}
		}

		protected override T dumpPhosting<T>()
		{
			T retVal = base.dumpPhosting<T>();
			// Hosting PHP settings come from domainParams. DumpSettings may return null, which
			// overwrites any value the base set.
			if (domainParams.ContainsKey(PhpSettingsDumper.PHP_SETTING_ID))
			{
				PhpSettingsDumper phpSettingsDumper = new PhpSettingsDumper(DumpAgent);
				retVal.phpSettings = phpSettingsDumper.DumpSettings(domainParams[PhpSettingsDumper.PHP_SETTING_ID]);
			}
			return retVal;
		}

		private void dumpRestrictedUsers()
		{
			List<User> users = new List<User>();

			// Matches users bound to this subscription or owning mail in this domain; the LEFT
			// JOIN yields one row per matching mail record.
			string query = String.Format("SELECT login FROM smb_users LEFT JOIN mail ON smb_users.id = mail.userId WHERE smb_users.subscriptionDomainId = {0} OR mail.dom_id = {1}", Domain.id, Domain.id);
			using (PSASQLRecordSet rs = DumpEnv.db.query(query))
			{
				while (rs.next())
				{
					try
					{
						// Each login is dumped under the domain's parent schema object. A failure
						// is reported through onError and only that login is dropped.
						User user = new User(rs["login"]);
						PSADumpObject dumper = this.DumpAgent.createSmbUserDumpObject((this.Domain as Domain).ParentInSchema as IUsersOwner, user);
						dumper.dump();
						users.Add(user);
					}
					catch (Exception e)
					{
						DumpEnv.onError(String.Format("Cannot backup user '{0}'", rs["login"]), e);
					}
				}
			}

			// Adds users only when at least one dumped; the owner's list is created if null,
			// otherwise appended to.
			if (users.Count > 0)
			{
				if (((this.Domain as Domain).ParentInSchema as IUsersOwner).Users == null)
				{
					((this.Domain as Domain).ParentInSchema as IUsersOwner).Users = users;
				}
				else
				{
					((this.Domain as Domain).ParentInSchema as IUsersOwner).Users.AddRange(users);
				}
			}

		}

		private void dumpRestrictedRoles()
		{
			List<Role> roles = new List<Role>();


			// DISTINCT keeps one row per role even when several of its users match through
			// subscription or mail.
			string query = String.Format("SELECT DISTINCT smb_roles.id, smb_roles.name FROM smb_roles INNER JOIN smb_users ON smb_users.roleId = smb_roles.id LEFT JOIN mail ON smb_users.id = mail.userId WHERE subscriptionDomainId = {0} OR mail.dom_id = {1}", Domain.id, Domain.id);

			using (PSASQLRecordSet rs = DumpEnv.db.query(query))
			{
				while (rs.next())
				{
					try
					{
						// A failing role is reported by name and left out, while the loop
						// continues with the next row.
						Role role = new Role(rs["id"], rs["name"]);
						PSADumpObject dumper = this.DumpAgent.createSmbRoleDumpObject((this.Domain as Domain).ParentInSchema as IRolesOwner, role);
						dumper.dump();
						roles.Add(role);
					}
					catch (Exception e)
					{
						DumpEnv.onError(String.Format("Cannot backup role '{0}'", rs["name"]), e);
					}
				}
			}

			// Same merge rule as users: create the owner's Roles list if null, else append.
			if (roles.Count > 0)
			{
				if (((this.Domain as Domain).ParentInSchema as IRolesOwner).Roles == null)
				{
					((this.Domain as Domain).ParentInSchema as IRolesOwner).Roles = roles;
				}
				else
				{
					((this.Domain as Domain).ParentInSchema as IRolesOwner).Roles.AddRange(roles);
				}
			}
		}

		/// <summary>
		/// Sealed empty override: no subdomain content is written by this class or any class
		/// derived from it.
		/// </summary>
		protected sealed override void dumpSubDomainContent(Phosting phosting, String name, Subdomain subdom)
		{

		}
	}
}
