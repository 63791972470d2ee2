/*
 * Describes, for XmlSerializer, how a domain or site of the dump is written as XML and read back.
 * Each public field maps to an attribute or a child element named in its attribute, and the nested
 * classes hold the hosting, mail, Java, database and DNS parts. The dump objects create these
 * objects, fill their fields from the panel's database and attach them to their owners, so nothing
 * here runs logic of its own. Lists that start empty let fillers call Add without a null check,
 * and fields left null are left out of the XML. Phosting and Subdomain give IContentHolder the
 * same list they serialize as content.
 */
using System.Collections.Generic;
using System.Xml.Serialization;
using psadumpschema.Types;

namespace psadumpschema
{
    /// <summary>
    /// A site of the panel: a domain with its own webspace (Domain) or one added to another's.
    /// </summary>
    public class Site
    {
        [XmlAttribute("name")]
        public string name;
        [XmlAttribute("asc-name")]
        public string ascName;
        [XmlAttribute("id")]
        public string id;
        [XmlAttribute("parent-domain-name")]
        public string parentDomainName;
        /// <summary>
        /// Child elements are written in the order their fields are declared, with base class
        /// fields before those of Domain, so moving a field changes the order of children in the
        /// XML; attributes carry no order.
        /// </summary>
        [XmlElement("properties")]
        public DomainProperties properties;
        [XmlElement("phosting")]
        public DomainPhosting phosting;
        /// <summary>
        /// shosting and fhosting share the Forwarding type and differ only in element name.
        /// doDomainDump fills at most one of phosting, shostingObject and fhostingObject, chosen by
        /// the hosting type (vrt_hst, std_fwd or frm_fwd), so the other two stay null and are left
        /// out.
        /// </summary>
        [XmlElement("shosting")]
        public Forwarding shostingObject;
        [XmlElement("fhosting")]
        public Forwarding fhostingObject;
        [XmlElement("mailsystem")]
        public Mailsystem mailsystem;
        [XmlElement("maillists")]
        public MailLists maillists;
        [XmlElement("tomcat")]
        public Tomcat tomcat;
        /// <summary>
        /// Starts empty, but doDomainDump replaces it with the list DumpDatabases returns; each
        /// database is a repeated database element with no wrapper.
        /// </summary>
        [XmlElement("database")]
        public List<Database> databases = new List<Database>();
        /// <summary>
        /// Unlike the repeated elements around it, these records sit inside one dns-zone wrapper: a
        /// null list writes no dns-zone element at all, and an empty list writes an empty one.
        /// </summary>
        [XmlArray("dns-zone"), XmlArrayItem("dnsrec")]
        public List<DnsRecord> dnsRecords;
        /// <summary>
        /// One certificate-id element per id, holding the id as its text.
        /// </summary>
        [XmlElement("certificate-id")]
        public List<string> defaultCertificates;

        /// <summary>
        /// XmlSerializer needs a parameterless constructor to create objects when reading, and
        /// declaring the named constructor below removes the implicit one, so this one must stay.
        /// </summary>
        public Site()
        {
        }

        /// <summary>
        /// Sets only the name; readDomainInfo later looks the domain up by this name and fills id,
        /// ascName and properties, throwing if no domain has that name.
        /// </summary>
        public Site(string name)
        {
            this.name = name;
        }
    }

    /// <summary>
    /// A domain with its own webspace. It adds PHP settings, installed applications and the sites
    /// of its webspace, and PSADomainObject.dump appends each dumped site to sites.
    /// </summary>
    public class Domain : Site
    {
        [XmlElement("php-settings")]
        public PhpSettings phpSettings;
        [XmlElement("sapp-installed")]
        public List<SappInstalled> applications = new List<SappInstalled>();
        [XmlElement("site")]
        public List<Site> sites = new List<Site>();

        /// <summary>The account this domain is dumped under: Admin, Client or Reseller.</summary>
        [XmlIgnore]
        public object ParentInSchema;

        /// <summary>
        /// Needed by XmlSerializer, as in Site.
        /// </summary>
        public Domain()
        {
        }

        public Domain(string name)
            : base(name)
        {
        }
    }

    public class DomainProperties
    {
        /// <summary>
        /// Each address is its own ip element directly under properties; dumpDomainIpAddresses
        /// replaces the list with one Ip per address of the domain.
        /// </summary>
        [XmlElement("ip")]
        public List<Ip> ip;
        [XmlElement("status")]
        public string status;
    }

    public class Ip
    {
        [XmlElement("ip-address")]
        public CIpAddress ipAddress;
        [XmlElement("ip-type")]
        public IpTypeEntity ipType;
    }

    /// <summary>
    /// Base of DomainPhosting. dumpPhosting&lt;T&gt; builds either kind and fills in the system
    /// user, scripting, web users and subdomains, plus content unless only the configuration is
    /// dumped.
    /// </summary>
    public class Phosting : IContentHolder
    {
        [XmlAttribute("sys-user")]
        public string sysUser;
        [XmlElement("scripting")]
        public Scripting scripting;
        [XmlElement("php-settings")]
        public PhpSettings phpSettings;
        [XmlElement("webuser")]
        public List<WebUser> webusers = new List<WebUser>();
        [XmlElement("subdomain")]
        public List<Subdomain> subdomains = new List<Subdomain>();
        [XmlElement("content")]
        public List<Cid> content = new List<Cid>();

        /// <summary>
        /// This explicit interface implementation returns the same list object as the public field,
        /// so a Cid added through IContentHolder is serialized under content. Being non-public, the
        /// property itself is not seen by XmlSerializer.
        /// </summary>
        List<Cid> IContentHolder.content
        {
            get { return content; }
        }
    }

    public class DomainPhosting : Phosting
    {
        [XmlElement("properties")]
        public PhostingProperties properties;
    }

    public class PhostingProperties
    {
        [XmlElement("ip")]
        public List<Ip> ip;
    }

    /// <summary>
    /// Each flag is an attribute kept as the string read from the panel, and a null one is left
    /// out. dumpScriptingFromRS fills every flag but webdeploy, which it leaves null.
    /// </summary>
    public class Scripting
    {
        [XmlAttribute("php")]
        public string php;
        [XmlAttribute("asp")]
        public string asp;
        [XmlAttribute("ssi")]
        public string ssi;
        [XmlAttribute("perl")]
        public string perl;
        [XmlAttribute("python")]
        public string python;
        [XmlAttribute("webdeploy")]
        public string webdeploy;
    }

    public class WebUser
    {
        [XmlAttribute("name")]
        public string name;
        [XmlElement("scripting")]
        public Scripting scripting;
    }

    public class Subdomain : IContentHolder
    {
        [XmlAttribute("name")]
        public string name;
        [XmlAttribute("asc-name")]
        public string ascName;
        [XmlAttribute("id")]
        public string id;
        [XmlElement("https")]
        public CBoolean https;
        [XmlElement("fp")]
        public CBoolean fp;
        [XmlElement("fpssl")]
        public CBoolean fpssl;
        [XmlElement("fpauth")]
        public CBoolean fpauth;
        [XmlElement("content")]
        public List<Cid> content = new List<Cid>();

        /// <summary>
        /// As in Phosting, the interface gets the same list the content elements are written from.
        /// </summary>
        List<Cid> IContentHolder.content
        {
            get { return content; }
        }
    }

    public class PhpSettings
    {
        [XmlElement("notice-text")]
        public string noticeText;
        /// <summary>
        /// Each setting is a repeated setting element; if this is left null, no setting element is
        /// written.
        /// </summary>
        [XmlElement("setting")]
        public List<PhpSetting> settings;
    }

    public class PhpSetting
    {
        [XmlAttribute("name")]
        public string name;
        /// <summary>
        /// XmlText makes the value the element's text, so a setting is written as a setting element
        /// with a name attribute and the value as its content.
        /// </summary>
        [XmlText]
        public string value;

        /// <summary>
        /// Needed by XmlSerializer, as in Site.
        /// </summary>
        public PhpSetting()
        {
        }

        public PhpSetting(string name, string value)
        {
            this.name = name;
            this.value = value;
        }
    }

    /// <summary>
    /// doDomainDump creates this only when DomainServices has a mail row for the domain, and puts
    /// that row's status in properties; otherwise Site.mailsystem stays null and no mailsystem
    /// element is written.
    /// </summary>
    public class Mailsystem
    {
        [XmlElement("properties")]
        public DomainServiceProperties properties;
        [XmlElement("mailuser")]
        public List<MailUser> mailusers = new List<MailUser>();
    }

    public class MailUser
    {
        [XmlAttribute("name")]
        public string name;
        [XmlAttribute("id")]
        public string id;
        /// <summary>
        /// Null when the mailbox has no account id or no accounts row matches it
        /// (CreateAccountPassword); in that case no password element is written.
        /// </summary>
        [XmlElement("password")]
        public Password password;
    }

    public class MailLists
    {
        [XmlElement("properties")]
        public DomainServiceProperties properties;
        [XmlElement("status")]
        public string status;
        /// <summary>
        /// Each list name is the text of its own maillist element.
        /// </summary>
        [XmlElement("maillist")]
        public List<string> names = new List<string>();
    }

    /// <summary>
    /// dumpTomCat fills only the status, and only when the domain has a tomcat service row;
    /// properties stays null.
    /// </summary>
    public class Tomcat
    {
        [XmlElement("properties")]
        public DomainServiceProperties properties;
        [XmlElement("status")]
        public string status;
    }

    public class DnsRecord
    {
        [XmlAttribute("type")]
        public string type;
        [XmlAttribute("host")]
        public string host;
        [XmlAttribute("val")]
        public string val;
        [XmlAttribute("opt")]
        public string opt;
    }

    public class Database
    {
        [XmlAttribute("name")]
        public string name;
        [XmlAttribute("type")]
        public string type;
        /// <summary>
        /// Holds data_bases.db_server_id as DumpDatabase reads it; DumpDbServers keys the server
        /// entries by the id column of DatabaseServers.
        /// </summary>
        [XmlAttribute("db-server")]
        public string dbServer;
        [XmlAttribute("db-existent")]
        public string dbExistent;
        [XmlAttribute("prefix")]
        public string prefix;
        [XmlElement("aps-registry-id")]
        public ApsRegistryId apsRegistryId;
        [XmlElement("dbuser")]
        public List<DbUser> dbuser = new List<DbUser>();
    }

    public class DbUser
    {
        [XmlAttribute("name")]
        public string name;
        [XmlAttribute("db-user-existent")]
        public string dbUserExistent;
        /// <summary>
        /// Null when getDbUserPassword finds the row's passwd_type null, and then no password
        /// element is written.
        /// </summary>
        [XmlElement("password")]
        public Password password;
        [XmlElement("aps-registry-id")]
        public ApsRegistryId apsRegistryId;
    }
}
