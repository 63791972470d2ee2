/*
 * Declares the XML shape of a migration dump for XmlSerializer. The root element holds a version
 * attribute, the administrator and the server. The administrator holds resellers, clients and
 * domains, and each reseller holds clients in turn. Lists marked XmlElement become repeated
 * elements with no wrapper, while the Users and Roles properties, marked XmlArray, are written
 * inside users and roles wrapper elements. The owner interfaces let other code reach the users,
 * roles and domains of any level in the same way. Every class keeps a parameterless constructor,
 * which XmlSerializer needs to create instances when reading.
 */
using System.Collections.Generic;
using System.Xml.Serialization;
using psadumpschema.Types;

namespace psadumpschema
{
    /// <summary>
    /// The dump: the server and the administrator with the accounts chosen for it.
    /// </summary>
    [XmlRoot("migration-dump")]
    public class MigrationDump
    {
        [XmlAttribute("dump-version")]
        public string dumpVersion;
        [XmlElement("admin")]
        public Admin admin;
        [XmlElement("server")]
        public Server server;
    }

    /// <summary>
    /// Implemented by Admin and Client, and so by Reseller through inheritance.
    /// </summary>
    public interface IUsersOwner
    {
        List<User> Users { get; set; }
    }

    public interface IRolesOwner
    {
        List<Role> Roles { get; set; }
    }

    public interface IDomainsOwner
    {
        List<Domain> Domains { get; }
    }

    /// <summary>
    /// Admin has no name or id of its own; it owns resellers, clients and domains directly.
    /// </summary>
    public class Admin : IUsersOwner, IRolesOwner, IDomainsOwner
    {
        [XmlElement("limits-and-permissions")]
        public AdminLimitsAndPermissions limitsAndPermissions;
        [XmlElement("reseller")]
        public List<Reseller> resellers = new List<Reseller>();
        [XmlElement("client")]
        public List<Client> clients = new List<Client>();
        [XmlElement("domain")]
        public List<Domain> domains = new List<Domain>();
        /// <summary>
        /// Unlike the list fields, this property is not initialized, so it is null until it is set
        /// or read from XML.
        /// </summary>
        [XmlArray("users"), XmlArrayItem("user")]
        public List<User> Users { get; set; }
        [XmlArray("roles"), XmlArrayItem("role")]
        public List<Role> Roles { get; set; }

        /// <summary>
        /// The explicit implementation returns the same list object as the domains field, so
        /// domains added through the interface are serialized. Because it is not a public member of
        /// the class, it is not written as a second element.
        /// </summary>
        List<Domain> IDomainsOwner.Domains
        {
            get { return domains; }
        }
    }

    public class AdminLimitsAndPermissions
    {
        /// <summary>
        /// Not initialized here, so an Admin built in code has no permission list until one is
        /// assigned.
        /// </summary>
        [XmlElement("permission")]
        public List<Permission> permission;
    }

    public class Permission
    {
        [XmlAttribute("name")]
        public string name;
        [XmlAttribute("value")]
        public string value;

        public Permission()
        {
        }

        /// <summary>
        /// This constructor is for code that builds a dump; the serializer uses the empty one and
        /// fills the fields from the name and value attributes.
        /// </summary>
        public Permission(string name, string value)
        {
            this.name = name;
            this.value = value;
        }
    }

    public class Client : IUsersOwner, IRolesOwner, IDomainsOwner
    {
        [XmlAttribute("name")]
        public string name;
        [XmlAttribute("id")]
        public string id;
        [XmlAttribute("contact")]
        public string contact;
        [XmlAttribute("email")]
        public string email;
        /// <summary>
        /// Password is an element rather than an attribute because it has its own value, type and
        /// encoding.
        /// </summary>
        [XmlElement("password")]
        public Password password;
        [XmlElement("domain")]
        public List<Domain> domains = new List<Domain>();
        [XmlArray("users"), XmlArrayItem("user")]
        public List<User> Users { get; set; }
        [XmlArray("roles"), XmlArrayItem("role")]
        public List<Role> Roles { get; set; }

        public Client()
        {
        }

        public Client(string name)
        {
            this.name = name;
        }

        List<Domain> IDomainsOwner.Domains
        {
            get { return domains; }
        }
    }

    /// <summary>
    /// Inherits name, id, contact, email, password, domains, users and roles from Client, and adds
    /// the clients it owns as repeated client elements.
    /// </summary>
    public class Reseller : Client
    {
        [XmlElement("client")]
        public List<Client> clients = new List<Client>();

        public Reseller()
        {
        }

        public Reseller(string name)
            : base(name)
        {
        }
    }

    public class Password
    {
        [XmlElement("value")]
        public string Value;
        [XmlElement("type")]
        public PasswordTypeEntity type;
        [XmlElement("encoding")]
        public string encoding;

        public Password()
        {
        }

        public Password(string value)
        {
            Value = value;
        }
    }

    public class User
    {
        [XmlAttribute("name")]
        public string name;
        [XmlAttribute("id")]
        public string id;
        [XmlAttribute("role")]
        public string role;
        [XmlAttribute("file-sharing-id")]
        public string fileSharingId;
        [XmlAttribute("subscription-name")]
        public string subscriptionName;
        [XmlElement("properties")]
        public UserProperties properties;
        [XmlElement("limits-and-permissions")]
        public UserLimitsAndPermissions limitsAndPermissions;

        public User()
        {
        }

        public User(string name)
        {
            this.name = name;
        }
    }

    public class UserProperties
    {
        [XmlElement("password")]
        public Password password;
    }

    public class UserLimitsAndPermissions
    {
        /// <summary>
        /// Each assigned application is written as one assigned-application element holding its
        /// text.
        /// </summary>
        [XmlElement("assigned-application")]
        public List<string> assignedApplication = new List<string>();
    }

    public class Role
    {
        [XmlAttribute("id")]
        public string id;
        [XmlAttribute("name")]
        public string name;
        [XmlElement("limits-and-permissions")]
        public RoleLimitsAndPermissions limitsAndPermissions;

        public Role()
        {
        }

        public Role(string id, string name)
        {
            this.id = id;
            this.name = name;
        }
    }

    public class RoleLimitsAndPermissions
    {
        /// <summary>
        /// Starts as an empty list, while servicePermission starts as null.
        /// </summary>
        [XmlElement("permission")]
        public List<Permission> permission = new List<Permission>();
        [XmlElement("service-permission")]
        public List<RoleServicePermission> servicePermission;
    }

    public class RoleServicePermission
    {
        [XmlAttribute("classname")]
        public string classname;
        [XmlAttribute("permission-code")]
        public string permissionCode;
        [XmlAttribute("class")]
        public string permissionClass;
        [XmlAttribute("external-id")]
        public string externalId;
        [XmlAttribute("description")]
        public string description;
        [XmlElement("value")]
        public CBoolean value;

        public RoleServicePermission()
        {
        }

        public RoleServicePermission(string classname, string permissionCode, string permissionClass,
            string externalId, string description, CBoolean value)
        {
            this.classname = classname;
            this.permissionCode = permissionCode;
            this.permissionClass = permissionClass;
            this.externalId = externalId;
            this.description = description;
            this.value = value;
        }
    }
}
