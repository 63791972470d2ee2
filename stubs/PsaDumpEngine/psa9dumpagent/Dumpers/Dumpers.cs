// Stand-in for the panel's dump engine (psa9dumpagent.Dumpers): the dumpers the dump objects share,
// made by the agent's factory: passwords of the accounts table, databases and their servers, and
// the service templates.
using System;
using System.Collections.Generic;
using psadumpagent;
using psadumpschema;
using psadumpschema.Types;
using psa9dumpagent.Helpers;

namespace psa9dumpagent.Dumpers
{
    public abstract class Dumper
    {
        private readonly Psa9DumpAgent m_dumpAgent;

        protected Dumper(Psa9DumpAgent dumpAgent)
        {
            m_dumpAgent = dumpAgent;
        }

        public Psa9DumpAgent DumpAgent
        {
            get { return m_dumpAgent; }
        }

        public DumpEnv DumpEnv
        {
            get { return m_dumpAgent.DumpEnv; }
        }

        public PSASQLDatabase Db
        {
            get { return DumpEnv.db; }
        }
    }

    /// <summary>
    /// Makes each dumper once, when it is first asked for.
    /// </summary>
    public class DumpersFactory
    {
        protected readonly Psa9DumpAgent m_dumpAgent;
        private PasswordDumper m_passwordDumper;
        private DatabaseDumper m_databaseDumper;
        private TemplateDumper m_templateDumper;

        public DumpersFactory(Psa9DumpAgent dumpAgent)
        {
            m_dumpAgent = dumpAgent;
        }

        public PasswordDumper PasswordDumper
        {
            get { return m_passwordDumper ?? (m_passwordDumper = createPasswordDumper()); }
        }

        public DatabaseDumper DatabaseDumper
        {
            get { return m_databaseDumper ?? (m_databaseDumper = createDatabaseDumper()); }
        }

        public TemplateDumper TemplateDumper
        {
            get { return m_templateDumper ?? (m_templateDumper = createTemplateDumper()); }
        }

        protected virtual PasswordDumper createPasswordDumper()
        {
            return new PasswordDumper(m_dumpAgent);
        }

        protected virtual DatabaseDumper createDatabaseDumper()
        {
            return new DatabaseDumper(m_dumpAgent);
        }

        protected virtual TemplateDumper createTemplateDumper()
        {
            return new TemplateDumper(m_dumpAgent);
        }
    }

    public class PasswordDumper : Dumper
    {
        public PasswordDumper(Psa9DumpAgent dumpAgent)
            : base(dumpAgent)
        {
        }

        /// <summary>
        /// The password of an accounts row; null for an empty id or one no row has.
        /// </summary>
        public virtual Password CreateAccountPassword(string accountId)
        {
            if (string.IsNullOrEmpty(accountId))
            {
                return null;
            }
            using (PSASQLRecordSet rs = Db.query(string.Format("SELECT password, type FROM accounts WHERE id = {0}", Db.escape(accountId))))
            {
                if (!rs.next())
                {
                    return null;
                }
                Password password = new Password(rs["password"]);
                password.type = new PasswordTypeEntity(rs.getEnum<PasswordType>("type"));
                return password;
            }
        }
    }

    public class DatabaseDumper : Dumper
    {
        public DatabaseDumper(Psa9DumpAgent dumpAgent)
            : base(dumpAgent)
        {
        }

        /// <summary>
        /// The panel's database servers by id, with their administrators as stored.
        /// </summary>
        public virtual Dictionary<string, DbServer> DumpDbServers()
        {
            Dictionary<string, DbServer> servers = new Dictionary<string, DbServer>();
            using (PSASQLRecordSet rs = Db.query("SELECT id, type, host, port, admin_login, admin_password FROM DatabaseServers"))
            {
                while (rs.next())
                {
                    DbServer server = new DbServer();
                    server.id = rs["id"];
                    server.type = rs["type"];
                    server.host = rs["host"];
                    server.port = rs["port"];
                    server.dbAdmin = new DbAdmin();
                    server.dbAdmin.name = rs["admin_login"];
                    server.dbAdmin.password = new Password(rs["admin_password"]);
                    server.dbAdmin.password.type = new PasswordTypeEntity(PasswordType.pre_crypted);
                    servers[server.id] = server;
                }
            }
            return servers;
        }

        public List<Database> DumpDatabases(string domainId)
        {
            List<string> ids = new List<string>();
            using (PSASQLRecordSet rs = Db.query(string.Format("SELECT id FROM data_bases WHERE dom_id = {0}", Db.escape(domainId))))
            {
                while (rs.next())
                {
                    ids.Add(rs[0]);
                }
            }
            return ids.ConvertAll(DumpDatabase);
        }

        /// <summary>
        /// A database with its users; throws for an id no database has.
        /// </summary>
        public Database DumpDatabase(string dbId)
        {
            Database database = new Database();
            using (PSASQLRecordSet rs = Db.query(string.Format("SELECT name, type, db_server_id FROM data_bases WHERE id = {0}", Db.escape(dbId))))
            {
                if (!rs.next())
                {
                    throw new ApplicationException(string.Format("Database {0} is not found", dbId));
                }
                database.name = rs["name"];
                database.type = rs["type"];
                database.dbServer = rs["db_server_id"];
            }
            using (PSASQLRecordSet rs = Db.query(string.Format(
                "SELECT db_users.*, accounts.password passwd, accounts.`type` passwd_type FROM db_users LEFT JOIN accounts ON db_users.account_id = accounts.id WHERE db_users.db_id = {0}",
                Db.escape(dbId))))
            {
                while (rs.next())
                {
                    DbUser user = new DbUser();
                    user.name = rs["login"];
                    user.password = getDbUserPassword(rs);
                    database.dbuser.Add(user);
                }
            }
            return database;
        }

        /// <summary>
        /// The row's passwd and passwd_type; null where the user has none.
        /// </summary>
        protected virtual Password getDbUserPassword(PSASQLRecordSet rs)
        {
            if (rs["passwd_type"] == null)
            {
                return null;
            }
            Password password = new Password(rs["passwd"]);
            password.type = new PasswordTypeEntity(rs.getEnum<PasswordType>("passwd_type"));
            return password;
        }
    }

    /// <summary>
    /// The service templates with their items; references the dump resolves are taken out of the
    /// items by fillObjectsByReferencesFromTemplate, those it can't carry by the checker.
    /// </summary>
    public class TemplateDumper : Dumper
    {
        public TemplateDumper(Psa9DumpAgent dumpAgent)
            : base(dumpAgent)
        {
        }

        public List<Template> DumpTemplates()
        {
            List<Template> templates = new List<Template>();
            Dictionary<Template, string> ids = new Dictionary<Template, string>();
            using (PSASQLRecordSet rs = Db.query("SELECT id, name, type FROM Templates"))
            {
                while (rs.next())
                {
                    Template template = new Template();
                    template.name = rs["name"];
                    try
                    {
                        template.type = rs.getEnum<TemplateType>("type");
                    }
                    catch (ArgumentException)
                    {
                        DumpEnv.addWarning(string.Format("Template {0} of type {1} is not dumped", rs["name"], rs["type"]));
                        continue;
                    }
                    ids[template] = rs["id"];
                    templates.Add(template);
                }
            }
            psa100dumpagent.Checkers.TemplateChecker checker = createTemplateChecker();
            foreach (Template template in templates)
            {
                Dictionary<string, string> items = DumpHelpers.ReadNameValues(Db,
                    string.Format("SELECT element, value FROM TmplData WHERE tmpl_id = {0}", ids[template]));
                fillObjectsByReferencesFromTemplate(template, items);
                foreach (string item in checker.GetUnsupportedItems(items))
                {
                    DumpEnv.addWarning(string.Format("Item {0} of template {1} is not dumped", item, template.name));
                    items.Remove(item);
                }
                foreach (KeyValuePair<string, string> item in items)
                {
                    template.items.Add(new NameValueElement(item.Key, item.Value));
                }
            }
            return templates;
        }

        protected virtual psa100dumpagent.Checkers.TemplateChecker createTemplateChecker()
        {
            return new psa100dumpagent.Checkers.TemplateChecker();
        }

        /// <summary>
        /// Version 9's templates refer to nothing the dump carries.
        /// </summary>
        protected virtual void fillObjectsByReferencesFromTemplate(Template template, Dictionary<string, string> templateItemsData)
        {
        }
    }
}
