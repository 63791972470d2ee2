using System;
using System.Collections.Generic;
using System.Xml.Serialization;

namespace psadumpschema.Types
{
    /// <summary>
    /// A boolean of the dump, written as "true" or "false".
    /// </summary>
    public class CBoolean
    {
        [XmlText]
        public string Value;

        public CBoolean()
        {
        }

        public CBoolean(bool value)
        {
            Value = value ? "true" : "false";
        }

        /// <summary>
        /// Reads "true" or "false" in any case; anything else throws FormatException.
        /// </summary>
        public CBoolean(string value)
            : this(bool.Parse(value))
        {
        }

        /// <summary>
        /// A null or unreadable value takes the default.
        /// </summary>
        public CBoolean(string value, bool defaultValue)
        {
            bool parsed;
            Value = (bool.TryParse(value, out parsed) ? parsed : defaultValue) ? "true" : "false";
        }

        public static explicit operator CBoolean(bool value)
        {
            return new CBoolean(value);
        }
    }

    public class EmptyTypeEntity
    {
    }

    public class NameValueElement
    {
        [XmlAttribute("name")]
        public string name;
        [XmlText]
        public string value;

        public NameValueElement()
        {
        }

        public NameValueElement(string name, string value)
        {
            this.name = name;
            this.value = value;
        }
    }

    public class CIpAddress
    {
        [XmlText]
        public string Value;

        public CIpAddress()
        {
        }

        public CIpAddress(string value)
        {
            Value = value;
        }
    }

    /// <summary>
    /// "shared" or "exclusive", as the owner's IP pool records it.
    /// </summary>
    public class IpTypeEntity
    {
        [XmlText]
        public string Value;

        public IpTypeEntity()
        {
        }

        public IpTypeEntity(string value)
        {
            Value = value;
        }
    }

    /// <summary>
    /// The services of a domain whose IP addresses the DomainServices table records; the name in
    /// lower case is the table's type value.
    /// </summary>
    public enum ServiceType
    {
        WEBSITE,
        MAIL,
        MAILLIST,
        TOMCAT,
    }

    public class DomainServiceProperties
    {
        [XmlElement("ip")]
        public List<Ip> ip;
        [XmlElement("status")]
        public string status;
    }

    public class Forwarding
    {
        public class Properties
        {
            [XmlElement("ip")]
            public List<Ip> ip;
        }

        [XmlElement("url")]
        public string url;
        [XmlElement("properties")]
        public Properties properties;
    }

    public enum UiModeType
    {
        Standard,
        Simple,
        Simplified,
        Classic,
    }

    public class UiModeEntity
    {
        [XmlText]
        public UiModeType Value;

        public UiModeEntity()
        {
        }

        public UiModeEntity(UiModeType value)
        {
            Value = value;
        }
    }

    /// <summary>
    /// The XML names are the values of the psa tables' password type columns.
    /// </summary>
    public enum PasswordType
    {
        [XmlEnum("plain")]
        cleartext,
        [XmlEnum("crypt")]
        pre_crypted,
        [XmlEnum("sym")]
        sym,
    }

    public class PasswordTypeEntity
    {
        [XmlText]
        public PasswordType Value;

        public PasswordTypeEntity()
        {
        }

        public PasswordTypeEntity(PasswordType value)
        {
            Value = value;
        }
    }

    public class ApsRegistryId
    {
        [XmlText]
        public string Value;

        public ApsRegistryId()
        {
        }

        public ApsRegistryId(string value)
        {
            Value = value;
        }
    }

    /// <summary>
    /// Kinds of content a dump object carries in files beside the dump.
    /// </summary>
    public enum CidType
    {
        DOCROOT,
        CGI_BIN,
        SUBDOMAIN_DOCROOT,
        SAPP_CONTENT,
        APSC_DATA,
        PACKAGE_ARCHIVE,
        FILES_SHARING,
    }

    /// <summary>
    /// One content file of a dump object, its path relative to the dump folder.
    /// </summary>
    public class Cid
    {
        [XmlAttribute("type")]
        public CidType type;
        [XmlAttribute("path")]
        public string path;

        public Cid()
        {
        }

        public Cid(CidType type, string path)
        {
            this.type = type;
            this.path = path;
        }
    }

    /// <summary>
    /// A dump object that carries content files.
    /// </summary>
    public interface IContentHolder
    {
        List<Cid> content { get; }
    }
}
