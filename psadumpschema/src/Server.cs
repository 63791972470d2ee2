/*
 * Describes, for XmlSerializer, the server part of the dump: interface and server preferences, DNS
 * settings, database servers, service templates, application vault, certificates and miscellaneous
 * name-value parameters. ServerDumpObject and the dumpers fill these objects. The server's content
 * list reaches IContentHolder the same way a domain's does. Value-type attributes, such as the
 * update flags and the template type, are always written, while null references are left out.
 */
using System.Collections.Generic;
using System.Xml.Serialization;
using psadumpschema.Types;

namespace psadumpschema
{
    public class Server : IContentHolder
    {
        [XmlElement("interface-preferences")]
        public InterfacePreferences interfacePreferences;
        [XmlElement("server-preferences")]
        public ServerPreferences preferences;
        [XmlElement("dns-settings")]
        public DnsSettings dnsSettings;
        /// <summary>
        /// One db-server element per server, with no wrapper element.
        /// </summary>
        [XmlElement("db-server")]
        public List<DbServer> dbServers = new List<DbServer>();
        [XmlElement("template")]
        public List<Template> templates = new List<Template>();
        [XmlElement("application-vault")]
        public ApplicationVault applicationVault;
        /// <summary>
        /// Null unless set, and then no certificate-id element is written; otherwise each id is the
        /// text of its own element.
        /// </summary>
        [XmlElement("certificate-id")]
        public List<string> certificates;
        [XmlElement("misc")]
        public ServerMisc misc;
        /// <summary>
        /// Filled by dumpServerFileSharingSettings with the smb_settings entries whose names start
        /// with fileSharing.
        /// </summary>
        [XmlElement("file-sharing-setting")]
        public List<NameValueElement> fileSharingSettings;
        [XmlElement("content")]
        public List<Cid> content = new List<Cid>();

        /// <summary>
        /// Returns the same list as the content field, so content added through the interface is
        /// serialized.
        /// </summary>
        List<Cid> IContentHolder.content
        {
            get { return content; }
        }
    }

    public class InterfacePreferences
    {
        [XmlElement("ui-mode")]
        public UiModeEntity uiMode;
    }

    public class ServerPreferences
    {
        [XmlElement("disk-usage")]
        public DiskUsage diskUsage;
        [XmlElement("technical-domain")]
        public string technicalDomain;
        [XmlElement("show-commercial-apps")]
        public CBoolean showCommercialApps;
        [XmlElement("update-settings")]
        public UpdateSettings updateSettings;
    }

    public class DiskUsage
    {
        [XmlElement("include-admindumps")]
        public EmptyTypeEntity includeAdmindumps;
    }

    public class UpdateSettings
    {
        /// <summary>
        /// bool attributes are value types, so XmlSerializer always writes them as true or false,
        /// even on a new object where both are false.
        /// </summary>
        [XmlAttribute("automatic-updates")]
        public bool automaticUpdates;
        [XmlAttribute("upgrade-to-stable")]
        public bool upgradeToStable;
        [XmlAttribute("branch")]
        public string branch;

        /// <summary>
        /// Parameterless constructor for XmlSerializer, since the three-argument one removes the
        /// implicit one.
        /// </summary>
        public UpdateSettings()
        {
        }

        public UpdateSettings(bool automaticUpdates, bool upgradeToStable, string branch)
        {
            this.automaticUpdates = automaticUpdates;
            this.upgradeToStable = upgradeToStable;
            this.branch = branch;
        }
    }

    public class DnsSettings
    {
        [XmlElement("subdomain-own-zones")]
        public CBoolean subdomainOwnZones;
        /// <summary>
        /// Here the records are repeated dnsrec elements directly under dns-settings, while a
        /// site's records sit inside a dns-zone wrapper.
        /// </summary>
        [XmlElement("dnsrec")]
        public List<DnsRecord> records = new List<DnsRecord>();
    }

    public class ServerMisc
    {
        [XmlElement("param")]
        public List<NameValueElement> param;
    }

    public class DbServer
    {
        [XmlAttribute("id")]
        public string id;
        [XmlAttribute("type")]
        public string type;
        [XmlAttribute("host")]
        public string host;
        [XmlAttribute("port")]
        public string port;
        [XmlElement("db-admin")]
        public DbAdmin dbAdmin;
    }

    public class DbAdmin
    {
        [XmlAttribute("name")]
        public string name;
        [XmlElement("password")]
        public Password password;
    }

    /// <summary>
    /// The XML names are the type values of the psa Templates table.
    /// </summary>
    public enum TemplateType
    {
        /// <summary>
        /// The XML name is what gets written and read, not the C# name: Parametrized is written as
        /// domain. With no explicit values, Parametrized is 0, so a new Template holds it and
        /// writes type="domain".
        /// </summary>
        [XmlEnum("domain")]
        Parametrized,
        [XmlEnum("domain_addon")]
        Automatical,
        [XmlEnum("reseller")]
        Reseller,
    }

    public class Template
    {
        [XmlAttribute("name")]
        public string name;
        /// <summary>
        /// Being a value type, this is always written as an attribute, and reading a value outside
        /// the three XmlEnum names fails.
        /// </summary>
        [XmlAttribute("type")]
        public TemplateType type;
        /// <summary>
        /// Starts empty; DumpTemplates adds one item per TmplData row that is left after the
        /// checker's removals.
        /// </summary>
        [XmlElement("item")]
        public List<NameValueElement> items = new List<NameValueElement>();
        [XmlElement("php-settings")]
        public PhpSettings phpSettings;
    }
}
