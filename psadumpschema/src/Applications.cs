/*
 * Declares, for XmlSerializer, the XML shape of installed applications and of the application
 * packages stored for them; an installed application serialized on its own becomes a
 * sapp-installed document. SappInstalled and SAppPackage each expose their content list as a
 * public field, which the serializer writes as repeated content elements. They also expose it
 * through IContentHolder, which returns the same list, so content added through the interface is
 * written too. Databases, content and packages start as empty lists; the other members stay null
 * until set or read.
 */
using System.Collections.Generic;
using System.Xml.Serialization;
using psadumpschema.Types;

namespace psadumpschema
{
    /// <summary>
    /// An installed application; the panel's aps utility describes one in the same XML.
    /// </summary>
    [XmlRoot("sapp-installed")]
    public class SappInstalled : IContentHolder
    {
        [XmlElement("aps-registry-id")]
        public ApsRegistryId apsRegistryId;
        [XmlElement("sapp-spec")]
        public SappSpec sappSpec;
        [XmlElement("sapp-installdir")]
        public SappInstalldir sappInstalldir;
        [XmlElement("context")]
        public SappContext context;
        [XmlElement("sapp-license")]
        public SAppLicense license;
        /// <summary>
        /// apsc-data is kept as raw text and not parsed into a structure.
        /// </summary>
        [XmlElement("apsc-data")]
        public string apscData;
        [XmlElement("database")]
        public List<Database> databases = new List<Database>();
        [XmlElement("content")]
        public List<Cid> content = new List<Cid>();

        List<Cid> IContentHolder.content
        {
            get { return content; }
        }
    }

    public class SappSpec
    {
        [XmlElement("sapp-name")]
        public string name;
        [XmlElement("sapp-version")]
        public string version;
        [XmlElement("sapp-release")]
        public string release;
        [XmlElement("sapp-package-id")]
        public string sappPackageId;
    }

    public class SappInstalldir
    {
        [XmlElement("sapp-prefix")]
        public string prefix;
        /// <summary>
        /// The install directory carries its own registry id alongside the prefix.
        /// </summary>
        [XmlElement("aps-registry-id")]
        public ApsRegistryId apsRegistryId;
    }

    public class SappContext
    {
        [XmlAttribute("type")]
        public string type;

        public SappContext()
        {
        }

        public SappContext(string type)
        {
            this.type = type;
        }
    }

    public class SAppLicense
    {
        [XmlElement("aps-registry-id")]
        public ApsRegistryId apsRegistryId;
        [XmlElement("license-type")]
        public string licenseType;
        [XmlElement("activation-code")]
        public string activationCode;
        [XmlElement("use-stub")]
        public CBoolean useStub;
    }

    public class ApplicationVault
    {
        /// <summary>
        /// Each stored package becomes one sapp-package element directly under the vault element.
        /// </summary>
        [XmlElement("sapp-package")]
        public List<SAppPackage> packages = new List<SAppPackage>();
    }

    public class SAppPackage : IContentHolder
    {
        [XmlElement("sapp-name")]
        public string name;
        [XmlElement("sapp-version")]
        public string version;
        [XmlElement("sapp-release")]
        public string release;
        [XmlElement("sapp-package-id")]
        public string sappPackageId;
        [XmlElement("settings")]
        public SAppPackageSettings settings;
        [XmlElement("content")]
        public List<Cid> content = new List<Cid>();

        List<Cid> IContentHolder.content
        {
            get { return content; }
        }
    }

    public class SAppPackageSettings
    {
        [XmlElement("setting")]
        public List<SAppPackageSetting> setting;
    }

    public class SAppPackageSetting
    {
        [XmlElement("name")]
        public string name;
        /// <summary>
        /// A setting may hold several values, each written as its own value element.
        /// </summary>
        [XmlElement("value")]
        public List<string> value;
    }
}
